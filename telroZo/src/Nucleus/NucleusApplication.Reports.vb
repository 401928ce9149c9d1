Imports System.Globalization
Imports System.IO
Imports System.Net.Mail
Imports System.Runtime.CompilerServices
Imports telroZo.Common
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel

Namespace telroZo.Nucleus

    ''' <summary>
    ''' Reports and documents. A stored document is a Dokumentumok row: a report or an RTF
    ''' document points through ReportRecordID at a Data record of RecordType 'Report' (its
    ''' values as &lt;Record … /&gt;; an RTF document's body is the attribute "text") and through
    ''' FormDataRecID at a 'FormData' record (0 when none); a stored file has no ReportRecordID
    ''' but an ArchiveFile (relative to the archive folder, see AddFileToArchive); an archived card
    ''' has ReportRecordID 0. Templates are Resources rows of ResourceType 'nedReport' by name and
    ''' version: a report's XML is the element list that <see cref="nedReportForm"/> describes, an
    ''' RTF document's ("rtf_…") XML is the RTF of the template itself, its text fields written
    ''' &lt;#NAME&gt; (see RTFDocument.GetTextFields). Templates of panel values (F1 lists of
    ''' ListType 'Xml', the GYSESablon list) are Lists rows whose Value is a
    ''' &lt;Record NAME="value" … /&gt; element, each attribute setting the control of that name.
    ''' </summary>
    Partial Public Class NucleusApplication

#Region "Opening reports and documents"

        ''' <summary>
        ''' A new report window of the template (Resources 'nedReport', name and version) for the
        ''' patient root and the owner record rec, not yet shown. Nothing, after a message, when the
        ''' template is missing or unreadable.
        ''' </summary>
        Public Function LaunchReport(name As String, version As Integer, root As Long, rec As Long, title As String, autoSave As Boolean) As nedReportForm
            Dim template = GetTemplate(name, version)
            If template Is Nothing Then Return Nothing
            Try
                Return New nedReportForm(name, version, template, title) With {.RootID = root, .ParentID = rec, .NewParentID = rec, .AutoSave = autoSave}
            Catch ex As Exception
                ShowError("Dokumentum írása", $"A(z) {name} sablon nem olvasható: {ex.Message}")
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' A new, editable RTF document of the template (Resources 'nedReport', an "rtf_…" name)
        ''' for the patient root and the owner record parent, not yet shown, titled as the template list
        ''' names it when no title is given. The patient's text fields are filled as
        ''' <see cref="CollectFormData"/> gives them for <paramref name="root"/>, the doctor's ORV_NEVE
        ''' and ORV_BELYEG from <paramref name="orvos"/>; the others are left to the caller. Nothing,
        ''' after a message, when the template is missing.
        ''' </summary>
        ''' <param name="printPreview">Handed to the window (which prints without a preview).</param>
        Public Function LaunchRTFDoc(name As String, version As Integer, root As Long, parent As Long, orvos As Orvos, title As String, printPreview As Boolean) As RTFDocument
            Dim template = GetTemplate(name, version)
            If template Is Nothing Then Return Nothing
            Dim doc As New RTFDocument(GUI.DPIScale, printPreview, True, ExtCallBackHandler) With {
                .DocName = name, .DocVersion = version, .RootID = root, .ParentID = parent, .NewParentID = parent}
            doc.LoadTemplate(If(title, ResourceList.TemplateTitle(name, template)), template)
            If root > 0 Then doc.PopulateTextFields(CollectFormData(Nothing, doc.GetTextFields(), doc.Title, 0, root, parent, Nothing))
            If orvos IsNot Nothing Then
                doc.SetTextField("ORV_NEVE", $"{orvos.Titulus} {orvos.Nev}".Trim())
                doc.SetTextField("ORV_BELYEG", orvos.PecsetSzam)
            End If
            doc.SetReadonly(False)
            Return doc
        End Function

        ''' <summary>The XML of a 'nedReport' resource; Nothing after a message when it is missing.</summary>
        Private Function GetTemplate(name As String, version As Integer) As String
            If DBConn Is Nothing Then Return Nothing
            Dim xml = DBConn.DBClient.RunParametricScalar("SELECT XML FROM Resources WHERE ResourceType='nedReport' AND ResourceName=@Name AND Version=@Ver", "@Name", If(name, ""), "@Ver", version)
            If xml Is Nothing OrElse IsDBNull(xml) OrElse CStr(xml) = "" Then
                ShowError("Dokumentum írása", $"A(z) {name} ({version}) dokumentumsablon nem található!")
                Return Nothing
            End If
            Return CStr(xml)
        End Function

        ''' <summary>
        ''' Opens the stored report or RTF document (Dokumentumok ID) in its window (a report's panel
        ''' filled from its 'FormData' record), or brings its open window to the front, and returns the window (a nedReportForm or an RTFDocument);
        ''' Nothing when the row holds no report. A copy saved from it belongs to newParentID.
        ''' </summary>
        Public Function OpenReport(id As Long, newParentID As Long, autoSave As Boolean) As Form
            If DBConn Is Nothing Then Return Nothing
            Dim open = If(FormMgr.FindForm(FormManager.FormTypes.Report, id), FormMgr.FindForm(FormManager.FormTypes.RTFDoc, id))
            If open IsNot Nothing Then
                open.BringToFront()
                Return open
            End If
            Dim row = DBConn.DBClient.RunSqlToRow("SELECT D.Root, D.Parent, D.Description, D.DocType, D.ReportName, D.ReportVersion, R.XML, R.LargeXml, F.XML FROM Dokumentumok D INNER JOIN Data R ON R.ID=D.ReportRecordID LEFT JOIN Data F ON F.ID=D.FormDataRecID WHERE D.ID=@ID", "@ID", id)
            If row Is Nothing Then Return Nothing
            Dim name = Str(row(4)), xml = Str(row(6))
            If xml = "" Then xml = Str(row(7))
            Dim f As Form
            If name.StartsWith("rtf_", StringComparison.OrdinalIgnoreCase) Then
                Dim doc As New RTFDocument(GUI.DPIScale, False, True, ExtCallBackHandler) With {
                    .DocName = name, .DocVersion = Int(row(5)), .RootID = Lng(row(0)), .ParentID = Lng(row(1)), .NewParentID = newParentID,
                    .RecordID = id, .DocumentTitle = Str(row(2)), .DocumentType = Str(row(3))}
                doc.LoadRtf(Str(row(2)), XmlAttr(xml, "text"))
                doc.SetReadonly(False)
                f = doc
            Else
                Dim rep = LaunchReport(name, Int(row(5)), Lng(row(0)), Lng(row(1)), Str(row(2)), autoSave)
                If rep Is Nothing Then Return Nothing
                rep.PopulateReport(xml, False)
                rep.PopulatePanel(Str(row(8)))
                rep.RecordID = id
                rep.NewParentID = newParentID
                rep.DocumentTitle = Str(row(2))
                rep.DocumentType = Str(row(3))
                f = rep
            End If
            f.Show()
            FormMgr.Add(f)
            Return f
        End Function

        ''' <summary>Opens a stored RTF document (Dokumentumok ID), as <see cref="OpenReport"/>.</summary>
        Public Function OpenRTF(id As Long) As RTFDocument
            Return TryCast(OpenReport(id, -1, False), RTFDocument)
        End Function

        ''' <summary>
        ''' The latest stored document of the patient whose template name is like
        ''' <paramref name="reportName"/> (SQL LIKE, e.g. "rtf_cyto%"), of the owner record parent
        ''' when <paramref name="ofParent"/> is set; its Dokumentumok ID, -1 when there is none.
        ''' </summary>
        Public Shared Function FindDocument(reportName As String, root As Long, parent As Long, ofParent As Boolean) As Long
            Dim db = NucleusApp.DBConn
            If db Is Nothing Then Return -1
            Dim v = db.DBClient.RunParametricScalar("SELECT TOP(1) ID FROM Dokumentumok WHERE ReportName LIKE @Name AND Root=@Root" & If(ofParent, " AND Parent=@Parent", "") & " ORDER BY ID DESC",
                                                    "@Name", If(reportName, ""), "@Root", root, "@Parent", parent)
            Return If(v Is Nothing OrElse IsDBNull(v), -1L, Convert.ToInt64(v))
        End Function

#End Region

#Region "Saving and deleting"

        ''' <summary>
        ''' Stores the report: its values (CreateXML) as a 'Report' record and a Dokumentumok row
        ''' (Description DocumentTitle, DocType DocumentType) of the report's patient and owner
        ''' record; a report already stored (RecordID &gt; 0) is updated in place. The report then
        ''' counts as unchanged and RecordID holds the row. False after a message on failure.
        ''' </summary>
        ''' <param name="docDate">The document's date, yyyy.MM.dd (LastUpdated; today when empty).</param>
        ''' <param name="formDataXml">Values of the report's panel, stored as a 'FormData' record keyed by the panel's name (Nothing: the values of the report's own panel, if it has one).</param>
        Public Function SaveReportToDB(report As nedReportForm, Optional docDate As String = Nothing, Optional formDataXml As String = Nothing) As Boolean
            If report Is Nothing Then Return False
            Dim pnl = report.GetReportPanel()
            Dim id = SaveDocument(report.RecordID, report.ReportName, report.ReportVersion, report.RootID, report.ParentID, report.DocumentType, report.DocumentTitle, report.CreateXML(), If(formDataXml, pnl?.CreateXML()), docDate, pnl?.PanelXMLName)
            If id <= 0 Then Return False
            report.RecordID = id
            report.Changed = False
            Return True
        End Function

        ''' <summary>
        ''' Stores the RTF document as <see cref="SaveReportToDB"/> does a report, its RTF as the
        ''' "text" of the 'Report' record and its filled text fields as the record's other values.
        ''' </summary>
        Public Function SaveRTFDocToDB(doc As RTFDocument, Optional docDate As String = Nothing) As Boolean
            If doc Is Nothing Then Return False
            Dim rec As New XElement("Record", New XAttribute("text", doc.Rtf))
            For Each f In doc.GetTextFields()
                Dim v = doc.GetTextField(f).Trim()
                If v <> "" AndAlso Not v.StartsWith("{\rtf") Then rec.SetAttributeValue(System.Xml.XmlConvert.EncodeLocalName(f.Split(","c)(0)), v)
            Next
            ' A stored document reopened (no template, so no fields) keeps the fields it was stored with.
            If doc.RecordID > 0 AndAlso doc.GetTextFields().Count = 0 AndAlso DBConn IsNot Nothing Then
                Dim old = Str(DBConn.DBClient.RunParametricScalar("SELECT R.XML FROM Dokumentumok D INNER JOIN Data R ON R.ID=D.ReportRecordID WHERE D.ID=@ID", "@ID", doc.RecordID))
                If old.StartsWith("<") Then rec.Add(XElement.Parse(old).Attributes().Where(Function(a) a.Name.LocalName <> "text"))
            End If
            Dim pnl = doc.GetReportPanel()
            Dim id = SaveDocument(doc.RecordID, doc.DocName, doc.DocVersion, doc.RootID, doc.ParentID, doc.DocumentType, doc.DocumentTitle, rec.ToString(SaveOptions.DisableFormatting), pnl?.CreateXML(), docDate, pnl?.PanelXMLName)
            If id <= 0 Then Return False
            doc.RecordID = id
            Return True
        End Function

        ''' <summary>Writes or rewrites a stored document; its Dokumentumok ID, -1 after a message. The panel values are keyed by formKey (else the template's name).</summary>
        Private Function SaveDocument(docID As Long, name As String, version As Integer, root As Long, parent As Long, docType As String, title As String, xml As String, formXml As String, docDate As String, Optional formKey As String = Nothing) As Long
            If DBConn Is Nothing Then Return -1
            Dim dt As Date
            If Not Date.TryParseExact(If(docDate, "").Trim(), "yyyy.MM.dd", CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then dt = Today
            Dim c = DBConn.DBClient
            Dim old = If(docID > 0, c.RunSqlToRow("SELECT ReportRecordID, FormDataRecID FROM Dokumentumok WHERE ID=@ID", "@ID", docID), Nothing)
            Dim repID As Long = If(old Is Nothing, 0L, Lng(old(0))), formID As Long = If(old Is Nothing, 0L, Lng(old(1)))
            Dim ok As Boolean
            If repID > 0 Then
                ok = DBConn.RunSqlUpdtRecord(repID, "Report", version, title, root, parent, xml) > 0
            Else
                repID = DBConn.RunSqlAddRecord("Report", version, title, root, parent, xml)
                ok = repID > 0
            End If
            ' A report without a panel keeps an empty one, which the front-ends' copy of an earlier document joins.
            If ok Then
                If String.IsNullOrEmpty(formXml) Then formXml = "<Record />"
                If formID > 0 Then
                    ok = DBConn.RunSqlUpdtRecord(formID, "FormData", version, If(formKey, name), root, parent, formXml) > 0
                Else
                    formID = DBConn.RunSqlAddRecord("FormData", version, If(formKey, name), root, parent, formXml)
                    ok = formID > 0
                End If
            End If
            If ok Then
                If old IsNot Nothing Then
                    ok = c.RunParametricSql("UPDATE Dokumentumok SET Description=@Descr, DocType=@Type, FormDataRecID=@Form, LastUpdated=@Date WHERE ID=@ID",
                                            "@Descr", If(title, ""), "@Type", If(docType, ""), "@Form", formID, "@Date", dt, "@ID", docID)
                Else
                    docID = c.RunSqlCmdID("INSERT INTO Dokumentumok (Root,Parent,Description,ReportRecordID,FormDataRecID,DocType,ReportName,ReportVersion,Status,Created,LastUpdated) VALUES (@Root,@Parent,@Descr,@Rep,@Form,@Type,@Name,@Ver,0,@Created,@Date)",
                                          "@Root", root, "@Parent", parent, "@Descr", If(title, ""), "@Rep", repID, "@Form", formID, "@Type", If(docType, ""), "@Name", If(name, ""), "@Ver", version, "@Created", Now, "@Date", dt)
                    ok = docID > 0
                End If
            End If
            If Not ok Then
                ShowError("Dokumentum mentése", "A dokumentum mentése nem sikerült!" & vbCrLf & DBConn.LastError)
                Return -1
            End If
            Return docID
        End Function

        ''' <summary>
        ''' Deletes a stored document: the Dokumentumok row, a report's 'Report' and 'FormData'
        ''' records, a stored file's copy in the archive and the document's eHR entries (EETD rows
        ''' of ETY 'EG'). The list control given (the _DOKUMENTUMOK table) is reloaded through
        ''' <see cref="RefreshDokumentumList"/>. False when there is no such document.
        ''' </summary>
        Public Function DokDelete(tv As Object, id As Long) As Boolean
            If DBConn Is Nothing OrElse id <= 0 Then Return False
            Dim c = DBConn.DBClient
            Dim row = c.RunSqlToRow("SELECT ReportRecordID, FormDataRecID, ArchiveFile FROM Dokumentumok WHERE ID=@ID", "@ID", id)
            If row Is Nothing Then Return False
            If Lng(row(0)) > 0 Then c.RunParametricSql("DELETE FROM Data WHERE ID IN (@Rep, @Form) AND RecordType IN ('Report','FormData')", "@Rep", Lng(row(0)), "@Form", Lng(row(1)))
            DeleteArchived(Str(row(2)))
            If DBConn.IsTableExists("EETD") Then c.RunParametricSql("DELETE FROM EETD WHERE ETY='EG' AND REF=@ID", "@ID", id)
            c.RunParametricSql("DELETE FROM Dokumentumok WHERE ID=@ID", "@ID", id)
            If TypeOf tv Is Control Then RefreshDokumentumList(CType(tv, Control).FindForm())
            Return True
        End Function

        ''' <summary>Deletes a stored document and its records without asking (the caller has asked); see <see cref="DokDelete"/>.</summary>
        Public Function DeleteDocAndData(id As Long) As Boolean
            Return DokDelete(Nothing, id)
        End Function

        ''' <summary>Deletes a structured (OMSZ) referral: its 'OMSZBeu' Data record and the records under it.</summary>
        Public Function DeleteStructuredBeu(id As Long) As Boolean
            If DBConn Is Nothing OrElse id <= 0 Then Return False
            If DBConn.DBClient.RunParametricScalar("SELECT ID FROM Data WHERE ID=@ID AND RecordType='OMSZBeu'", "@ID", id) Is Nothing Then Return False
            Return DBConn.DBClient.RunParametricSql("DELETE FROM Data WHERE ID=@ID OR Parent=@ID", "@ID", id)
        End Function

        ''' <summary>
        ''' Deletes the visit of the selected row of a visit list (_MEGJELENESEK) after asking: the
        ''' card's Kartonok row and its Data records (the card's record and those under it); the row
        ''' leaves the list. A rapid-test row (negative ID) has no card: its record and row are the
        ''' caller's to remove (RemoveRAT). True when the user confirmed the deletion.
        ''' </summary>
        Public Function DeleteKarton(table As nedTableView) As Boolean
            If DBConn Is Nothing OrElse table Is Nothing OrElse table.SelectedID = 0 Then Return False
            Dim id = table.SelectedID
            If Not ShowYesNoQuestion("Törlés", "Biztos, hogy törölni akarja a kijelölt megjelenést?", table.FindForm()) Then Return False
            If id > 0 Then
                DBConn.BeginTransaction()
                Dim ok = DBConn.DBClient.RunParametricSql("DELETE FROM Data WHERE ID=@ID OR Root=@ID", "@ID", id) AndAlso
                         DBConn.DBClient.RunParametricSql("DELETE FROM Kartonok WHERE RecordID=@ID", "@ID", id)
                If Not ok Then
                    DBConn.RollbackTransaction()
                    ShowError("Törlés", $"A megjelenés nem törölhető: {DBConn.LastError}", table.FindForm())
                    Return False
                End If
                DBConn.CommitTransaction()
                table.DeleteTableRow(id)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Reloads the document list of a card window: the content of the window (its Content)
        ''' fills the _DOKUMENTUMOK table with all the patient's documents (LoadDokumentumok with
        ''' "Minden"). Nothing to do without a window or such a table.
        ''' </summary>
        Public Shared Sub RefreshDokumentumList(form As Form)
            If form Is Nothing OrElse form.IsDisposed Then Return
            Dim found = form.Controls.Find("_DOKUMENTUMOK", True)
            If found.Length = 0 Then Return
            Try
                Dim content = CallByName(form, "Content", CallType.Get)
                If content IsNot Nothing Then CallByName(content, "LoadDokumentumok", CallType.Method, found(0), "Minden")
            Catch ex As MissingMemberException
            End Try
        End Sub

#End Region

#Region "Stored files"

        ''' <summary>
        ''' Takes a stored file (Dokumentumok ArchiveFile) out of the archive into the temporary
        ''' folder under its description and, with <paramref name="show"/>, opens it with the
        ''' viewer of its kind. A report row without a file opens as a report. The copy's path is
        ''' returned in <paramref name="file"/>. False after a message when the file is missing.
        ''' </summary>
        Public Shared Function GetDocument(id As Long, show As Boolean, Optional ByRef file As String = Nothing) As Boolean
            Dim app = NucleusApp
            If app.DBConn Is Nothing Then Return False
            Dim row = app.DBConn.DBClient.RunSqlToRow("SELECT ArchiveFile, Description, ReportRecordID FROM Dokumentumok WHERE ID=@ID", "@ID", id)
            If row Is Nothing Then Return False
            Dim archived = Str(row(0))
            If archived = "" Then
                If show AndAlso Lng(row(2)) > 0 Then Return app.OpenReport(id, -1, False) IsNot Nothing
                ShowWarrning("Dokumentum megnyitása", "A dokumentumhoz nem tartozik tárolt fájl.", Nothing)
                Return False
            End If
            If String.IsNullOrEmpty(app.ArchiveFolder) Then app.SetArchiveFile()
            Dim source = $"{app.ArchiveFolder}\{archived}"
            Dim name = String.Concat(Str(row(1)).Split(Path.GetInvalidFileNameChars()))
            If name = "" Then name = $"dokumentum{id}"
            Dim target = Path.Combine(Path.GetTempPath(), name & Path.GetExtension(archived))
            Try
                IO.File.Copy(source, target, True)
            Catch ex As Exception
                ShowError("Dokumentum megnyitása", $"A dokumentum nem található az archívumban: {ex.Message}")
                Return False
            End Try
            file = target
            If show Then
                Try
                    Process.Start(New ProcessStartInfo(target) With {.UseShellExecute = True})
                Catch ex As Exception
                    ShowError("Dokumentum megnyitása", $"A dokumentum nem nyitható meg: {ex.Message}")
                    Return False
                End Try
            End If
            Return True
        End Function

        ''' <summary>
        ''' Sends the file as an attachment to the address through the practice's mail account
        ''' (see <see cref="MailFiles"/>). True when sent; a message tells the outcome.
        ''' </summary>
        Public Shared Function SendDocument(file As String, address As String) As Boolean
            If Not MailFiles("Továbbítás eMail-ben", address, $"Dokumentum - {Path.GetFileNameWithoutExtension(file)}",
                             $"Mellékelten küldjük a dokumentumot.{vbCrLf}{vbCrLf}{NucleusApp.SzolgaltatoAdatok?.Rendeles}", {file}) Then Return False
            ShowInfo("Továbbítás eMail-ben", $"A dokumentum elküldve: {address}", Nothing)
            Return True
        End Function

        ''' <summary>
        ''' Sends the files as attachments through the communicator's mail account, Config
        ''' CommClient "server|pop3 port|smtp port|address|password|box" (the address is the
        ''' sender and the login). False, with a message, when it is not set or the sending fails.
        ''' </summary>
        Friend Shared Function MailFiles(caption As String, address As String, subject As String, body As String, files As IEnumerable(Of String)) As Boolean
            Dim cfg = If(NucleusApp.DBConn?.GetConfig("CommClient"), "").Split("|"c)
            Dim port As Integer
            If cfg.Length < 5 OrElse Not Integer.TryParse(cfg(2), port) Then
                ShowWarrning(caption, "A levelezés beállításai hiányoznak (CommClient)!", Nothing)
                Return False
            End If
            Try
                Using msg As New MailMessage(cfg(3), address.Trim(), subject, body),
                      smtp As New SmtpClient(cfg(0), port) With {.Credentials = New System.Net.NetworkCredential(cfg(3), cfg(4))}
                    For Each f In files
                        msg.Attachments.Add(New Attachment(f))
                    Next
                    smtp.Send(msg)
                End Using
            Catch ex As Exception
                NucleusApp.AddLogEntry(2, $"{caption}: {ex.Message}")
                ShowError(caption, $"A levél elküldése nem sikerült:<br/>{ex.Message}")
                Return False
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Stores a scanned page in the patient's archive. The scanner is stood in for by its
        ''' output: the image or PDF file chosen; then the document type (Lists 'Dok.típusok') and
        ''' title are asked, the file is archived (AddFileToArchive) for the panel's patient
        ''' (RecordRoot) under its card (RecordParent, the sheet whose documents it lists) and the
        ''' window's document list is reloaded. False when cancelled.
        ''' </summary>
        Public Function ScanDocument(panel As Control) As Boolean
            If DBConn Is Nothing OrElse panel Is Nothing Then Return False
            Dim file As String
            Using dlg As New OpenFileDialog With {.Title = "Beolvasott dokumentum", .Filter = "Képek és PDF|*.jpg;*.jpeg;*.png;*.tif;*.tiff;*.bmp;*.pdf|Minden fájl|*.*"}
                If dlg.ShowDialog(panel.FindForm()) <> DialogResult.OK Then Return False
                file = dlg.FileName
            End Using
            Dim types = DBConn.RunSqlToList("SELECT Code FROM Lists WHERE Name='Dok.típusok' ORDER BY Code")
            Dim docType = "Egyéb dokumentum"
            If types.Count > 0 Then
                Dim i = New ValasztasDlg().ShowDialog("Dokumentum típusa", GUI.DPIScale, types.ToArray())
                If i <= 0 Then Return False
                docType = types(i - 1)
            End If
            Dim title = New TextBoxDlg With {.StartPosition = FormStartPosition.CenterScreen}.ShowDialog("Dokumentum megnevezése", "A dokumentum megnevezése:", "", Path.GetFileNameWithoutExtension(file))
            If String.IsNullOrEmpty(title) Then Return False
            Dim root = Lng(CallByName(panel, "RecordRoot", CallType.Get)), parent = Lng(CallByName(panel, "RecordParent", CallType.Get))
            If AddFileToArchive(root, parent, file, docType, title, Today.ToString("yyyy.MM.dd"), 0) <= 0 Then
                ShowError("Dokumentum beolvasása", "A dokumentum archiválása nem sikerült!")
                Return False
            End If
            RefreshDokumentumList(panel.FindForm())
            Return True
        End Function

#End Region

#Region "Templates of panel values"

        ''' <summary>
        ''' The template of the medical aid type chosen on a prescription panel (GYSETipChanged):
        ''' the Lists row Name 'GYSESablon', Code the type (its text or its code before " - ") sets
        ''' the panel's controls. Nothing happens for a type without a template.
        ''' </summary>
        Public Sub GYSESablon(sender As Object, arg As oEventArgs)
            Dim panel = TryCast(sender, Control), combo = TryCast(arg?.Target, Control)
            If DBConn Is Nothing OrElse panel Is Nothing OrElse combo Is Nothing Then Return
            Dim tip = combo.Text
            Dim xml = DBConn.DBClient.RunParametricScalar("SELECT TOP(1) Value FROM Lists WHERE Name='GYSESablon' AND (Code=@Tip OR Code=@Kod)",
                                                          "@Tip", tip, "@Kod", tip.Split({" - "}, StringSplitOptions.None)(0).Trim())
            If xml IsNot Nothing AndAlso Not IsDBNull(xml) Then ApplyTemplate(panel, CStr(xml))
        End Sub

        ''' <summary>
        ''' Sets the controls of the container from a template &lt;Record NAME="value" … /&gt;:
        ''' a check box is ticked by "True", any other control takes the value as its text.
        ''' Attributes without a control of their name are skipped.
        ''' </summary>
        Friend Shared Sub ApplyTemplate(container As Control, xml As String)
            Dim rec As XElement
            Try
                rec = XElement.Parse(xml)
            Catch ex As Exception
                Return
            End Try
            For Each a In rec.Attributes()
                Dim found = container.Controls.Find(a.Name.LocalName, True)
                If found.Length = 0 Then Continue For
                If TypeOf found(0) Is CheckBox Then
                    CType(found(0), CheckBox).Checked = String.Equals(a.Value, "True", StringComparison.OrdinalIgnoreCase)
                Else
                    found(0).Text = a.Value
                End If
            Next
        End Sub

#End Region

#Region "Printing"

        ''' <summary>
        ''' The outpatient sheet of a saved exam sheet window (its RecID) as an RTF document from
        ''' the template read from <paramref name="template"/> (see <see cref="ShowSheet"/>). The
        ''' EESZT switches do not change the printed sheet.
        ''' </summary>
        Public Function PrintAmbLap(form As Form, extraID As Object, template As StreamReader, eesztOK As Boolean, eesztForced As Boolean, callBack As EventHandler) As RTFDocument
            Return ShowSheet(form, extraID, template, "AmbLap", "Ambuláns lap", Nothing, callBack)
        End Function

        ''' <summary>The GP's outpatient sheet: as <see cref="PrintAmbLap"/>, with the doctor (ORVOS_NEVE, PECSETSZAM) and the provider's place in KELTEZES.</summary>
        Public Function PrintAmbLapGP(form As Form, template As StreamReader, szolg As Szolgaltato, orvos As Orvos, callBack As EventHandler) As RTFDocument
            Dim extra As New Dictionary(Of String, String) From {{"ORVOS_NEVE", orvos?.Nev}, {"PECSETSZAM", orvos?.PecsetSzam}, {"KELTEZES", $"{szolg?.Telepules}, {Today:yyyy.MM.dd}"}}
            Return ShowSheet(form, CallByName(form, "ExtraID", CallType.Get), template, "AmbLap", "Ambuláns lap", extra, callBack)
        End Function

        ''' <summary>The chart (kórlap) of a saved care sheet, from the outpatient template.</summary>
        Public Function PrintKorlap(form As Form, extraID As Object, template As StreamReader, eesztOK As Boolean, eesztForced As Boolean, callBack As EventHandler) As RTFDocument
            Return ShowSheet(form, extraID, template, "VLAP1", "Kórlap", Nothing, callBack)
        End Function

        ''' <summary>The one-day discharge report (zárójelentés) of a saved care sheet.</summary>
        Public Function PrintZaroEgynapos(form As Form, extraID As Object, template As StreamReader, eesztOK As Boolean, eesztForced As Boolean, callBack As EventHandler) As RTFDocument
            Return ShowSheet(form, extraID, template, "Zaro", "Zárójelentés", Nothing, callBack)
        End Function

        ''' <summary>The physiotherapy finding of a saved case sheet.</summary>
        Public Function PrinFizioLelet(form As Form, extraID As Object, template As StreamReader, eesztOK As Boolean, eesztForced As Boolean, callBack As EventHandler) As RTFDocument
            Return ShowSheet(form, extraID, template, "VLAP2fiz", "Fizioterápiás lelet", Nothing, callBack)
        End Function

        ''' <summary>
        ''' The radiology finding of a saved care sheet. <paramref name="sections"/> ("+DIAG|+OENO|…")
        ''' names the kinds of the sheet's panel records that are printed; the sheet's own record
        ''' always is.
        ''' </summary>
        Public Function PrintRadLelet(form As Form, extraID As Object, template As StreamReader, sections As String, withDiag As Boolean, eesztOK As Boolean, eesztForced As Boolean, tajChecked As Boolean, callBack As EventHandler) As RTFDocument
            Dim kinds = If(sections, "").Split("|"c).Where(Function(k) k.StartsWith("+")).Select(Function(k) k.Substring(1)).ToList()
            Return ShowSheet(form, extraID, template, "VLAP1rad", "Radiológiai lelet", Nothing, callBack, kinds)
        End Function

        ''' <summary>The master card (its RecID) from the TK template, with the drug and aid lists (RTF) in GYOGYSZEREK and SEGEDESZKOZOK.</summary>
        Public Function PrintAmbTK(form As Form, template As StreamReader, gyogyszerRtf As String, segedeszkRtf As String, callBack As EventHandler) As RTFDocument
            Dim extra As New Dictionary(Of String, String) From {{"GYOGYSZEREK", gyogyszerRtf}, {"SEGEDESZKOZOK", segedeszkRtf}}
            Return ShowSheet(form, CallByName(form, "ExtraID", CallType.Get), template, "TK", "Törzskarton", extra, callBack)
        End Function

        ''' <summary>The screening sheet of the screening log window from the PKSZ template.</summary>
        Public Function PrintPKSzures(form As Form, template As StreamReader, callBack As EventHandler) As RTFDocument
            Return ShowSheet(form, CallByName(form, "ExtraID", CallType.Get), template, "PKSZ", "Szűrés", Nothing, callBack)
        End Function

        ''' <summary>
        ''' The cytology finding of a case window: no template; the patient, the filled inputs of the
        ''' window's record panels ("caption: value") and the finding saved from its document editor
        ''' (the TXControl's record, RTF).
        ''' </summary>
        Public Function PrinCytoLelet(form As Form, eesztOK As Boolean, eesztForced As Boolean, callBack As EventHandler) As RTFDocument
            If DBConn Is Nothing Then Return Nothing
            Dim recID = Lng(CallByName(form, "RecID", CallType.Get)), root = Lng(CallByName(form, "ExtraID", CallType.Get))
            Dim lines As New List(Of String)
            Dim p = Person.GetPerson(root, True)
            If p IsNot Nothing Then lines.Add($"Név: {p.Nev}    Születési idő: {If(p.SzulDatum = Nothing, "", p.SzulDatum.ToString("yyyy.MM.dd"))}    TAJ: {p.TAJ}")
            lines.AddRange(CType(form, Global.telroZo.Common.nedForms.nedForm).Panels.OfType(Of Global.telroZo.Common.nedForms.nedFormPanel)().Where(Function(pn) pn.RecordType <> "").SelectMany(Function(pn) pn.GetFilledLines()))
            Dim tx = form.Controls.Find("LELET", True).OfType(Of TXControl)().FirstOrDefault()
            Dim lelet = If(tx Is Nothing, "", XmlAttr(If(DBConn.GetDataXML(recID, tx.TemplateName), ""), "text"))
            Dim doc As New RTFDocument(GUI.DPIScale, False, True, callBack) With {.DocName = "CYTLELET", .RootID = root}
            doc.LoadContent("Citológiai lelet", String.Join(vbLf, lines), lelet)
            doc.Show()
            Return doc
        End Function

        ''' <summary>Opens the stored RTF document (its Dokumentumok ID as text) and prints it.</summary>
        Public Sub PrintRTFDoc(id As String)
            OpenRTF(Lng(id))?.PrintDocument()
        End Sub

        ''' <summary>
        ''' A sheet as an RTF document from the template read from <paramref name="template"/>: its
        ''' text fields take the attributes of the window's records (the RecID's Data record and its
        ''' panels' records, those of the kinds in <paramref name="kinds"/> when given), the window's
        ''' patient's data (its ExtraID: BETEG_NEVE, SZUL_IDO, SZUL_HELY, ANYJA_NEVE, TAJ_SZAM, LAKCIM),
        ''' MAI_DATUM, KELTEZES and the <paramref name="extra"/> values. <paramref name="extraID"/> is
        ''' the card's Kartonok.ExtraID (an MD sheet's practice). The document is shown and returned
        ''' (Nothing without a database or template).
        ''' </summary>
        Private Function ShowSheet(form As Form, extraID As Object, template As StreamReader, docName As String, title As String, extra As Dictionary(Of String, String), callBack As EventHandler, Optional kinds As List(Of String) = Nothing) As RTFDocument
            If DBConn Is Nothing OrElse template Is Nothing Then Return Nothing
            Dim rtf = template.ReadToEnd()
            template.Dispose()
            Dim recID = Lng(CallByName(form, "RecID", CallType.Get))
            Dim root = Lng(CallByName(form, "ExtraID", CallType.Get))
            Dim values = SheetValues(recID, kinds)
            Dim p = Person.GetPerson(root, True)
            If p IsNot Nothing Then
                values("BETEG_NEVE") = p.Nev
                values("SZUL_IDO") = If(p.SzulDatum = Nothing, "", p.SzulDatum.ToString("yyyy.MM.dd"))
                values("SZUL_HELY") = p.SzulHely
                values("ANYJA_NEVE") = p.AnyjaNeve
                values("TAJ_SZAM") = p.TAJ
                values("LAKCIM") = p.Lakcim
            End If
            values("MAI_DATUM") = Today.ToString("yyyy.MM.dd")
            values("KELTEZES") = $"{SzolgaltatoAdatok?.Telepules}, {Today:yyyy.MM.dd}"
            If extra IsNot Nothing Then
                For Each kv In extra
                    values(kv.Key) = kv.Value
                Next
            End If
            Dim doc As New RTFDocument(GUI.DPIScale, False, True, callBack) With {.DocName = docName, .RootID = root, .ParentID = recID}
            doc.LoadTemplate(title, rtf)
            doc.PopulateTextFields(doc.GetTextFields().Select(Function(f)
                                                                  Dim v As String = Nothing
                                                                  values.TryGetValue(f.Split(","c)(0), v)
                                                                  Return v
                                                              End Function).ToArray())
            doc.Show()
            Return doc
        End Function

        ''' <summary>
        ''' The attributes and lists (an item a line) of the record, its panels' records (of the kinds given, when given:
        ''' a kind is the start of a RecordType, "CTMR" of "CTMRVizsg") and the record it hangs on (a master card's
        ''' register record); the first value of a name wins, the record hung on comes last.
        ''' </summary>
        Private Function SheetValues(recID As Long, kinds As List(Of String)) As Dictionary(Of String, String)
            Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim t = DBConn.DBClient.RunSqlToTable("SELECT ID, RecordType, XML FROM Data WHERE ID=@ID OR Parent=@ID OR ID=(SELECT Parent FROM Data WHERE ID=@ID) ORDER BY CASE WHEN ID=@ID OR Parent=@ID THEN 0 ELSE 1 END, ID", "@ID", recID)
            If t Is Nothing Then Return values
            For Each r As DataRow In t.Rows
                If kinds IsNot Nothing AndAlso Lng(r("ID")) <> recID AndAlso Not kinds.Any(Function(k) Str(r("RecordType")).StartsWith(k, StringComparison.OrdinalIgnoreCase)) Then Continue For
                Try
                    Dim x = XElement.Parse(Str(r("XML")))
                    For Each a In x.Attributes()
                        If Not values.ContainsKey(a.Name.LocalName) Then values(a.Name.LocalName) = a.Value
                    Next
                    For Each l In x.Elements("List").Where(Function(e) Not values.ContainsKey(CStr(e.Attribute("Name"))))
                        values(CStr(l.Attribute("Name"))) = String.Join(vbLf, l.Elements("ListItem").Select(Function(i) String.Join(" ", i.Attributes().Select(Function(a) a.Value).Where(Function(v) v <> ""))))
                    Next
                Catch ex As Exception
                End Try
            Next
            Return values
        End Function

        ''' <summary>The CoVid follow-up list (the log window's rows) as a landscape document, shown.</summary>
        Public Shared Sub PrintCoVidLista(grid As Object, title As String)
            ShowTableDocument("CoVid követés", title, grid)
        End Sub

        ''' <summary>The practice-community report (the log window's rows) of the period given as title, shown.</summary>
        Public Shared Sub PrintPraxKozReport(grid As Object, title As String)
            ShowTableDocument("Praxisközösségi jelentés", title, grid)
        End Sub

        ''' <summary>
        ''' Rows of a grid (a DataTable, DataView, DataGridView or ListView) as an RTF table on
        ''' landscape A4 in a document window under the heading, with the parameter line.
        ''' </summary>
        Private Shared Sub ShowTableDocument(heading As String, paramLine As String, grid As Object)
            Dim table = GridToTable(grid)
            If table Is Nothing OrElse table.Rows.Count = 0 Then
                ShowInfo(heading, "Nincs nyomtatható adat.", Nothing)
                Return
            End If
            Dim app = NucleusApp
            Dim rt As New RTFTable(table.DefaultView, "Courier New", 8, app.DefaultValues.A4L1 - 3)
            rt.SetColumns(table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
            rt.SetColumnsWidths(table.Columns.Cast(Of DataColumn).Select(Function(c) Math.Max(c.ColumnName.Length, table.Rows.Cast(Of DataRow).Select(Function(r) r(c).ToString().Length).DefaultIfEmpty(0).Max()) + 1).ToArray())
            Dim doc As New RTFDocument(app.GUI.DPIScale, True, False, app.ExtCallBackHandler) With {.DocName = heading, .HideSaveButton = True}
            doc.SetToA4L()
            doc.LoadContent(heading, paramLine, rt.GenerateNextPage())
            doc.Show()
        End Sub

        ''' <summary>The rows and column headings of a grid as text columns; Nothing for another object.</summary>
        Friend Shared Function GridToTable(grid As Object) As DataTable
            If TypeOf grid Is DataTable Then Return CType(grid, DataTable)
            If TypeOf grid Is DataView Then Return CType(grid, DataView).ToTable()
            Dim t As New DataTable
            If TypeOf grid Is DataGridView Then
                Dim g = CType(grid, DataGridView)
                Dim cols = g.Columns.Cast(Of DataGridViewColumn).Where(Function(c) c.Visible).OrderBy(Function(c) c.DisplayIndex).ToList()
                For Each c In cols
                    t.Columns.Add(UniqueName(t, c.HeaderText))
                Next
                For Each r As DataGridViewRow In g.Rows
                    If Not r.IsNewRow Then t.Rows.Add(cols.Select(Function(c) CObj(If(r.Cells(c.Index).FormattedValue, "").ToString())).ToArray())
                Next
                Return t
            End If
            If TypeOf grid Is ListView Then
                Dim lv = CType(grid, ListView)
                For Each c As ColumnHeader In lv.Columns
                    t.Columns.Add(UniqueName(t, c.Text))
                Next
                For Each it As ListViewItem In lv.Items
                    t.Rows.Add(Enumerable.Range(0, t.Columns.Count).Select(Function(i) CObj(If(i < it.SubItems.Count, it.SubItems(i).Text, ""))).ToArray())
                Next
                Return t
            End If
            Return Nothing
        End Function

        Private Shared Function UniqueName(t As DataTable, name As String) As String
            Dim n = If(String.IsNullOrEmpty(name), "Oszlop", name), i = 1
            While t.Columns.Contains(n)
                i += 1
                n = $"{name} {i}"
            End While
            Return n
        End Function

#End Region

#Region "Validity of fitness opinions"

        ''' <summary>
        ''' Sets the next examination date (element KOV_VIZSG) of a driving-licence fitness
        ''' opinion from the patient's age and the fitness group chosen (EUCSOP), see
        ''' <see cref="JogsiErvDate"/>.
        ''' </summary>
        Public Shared Sub SetJogsiErvDate(report As nedReportForm, group As String)
            Dim tb = report?.GetReportElement("KOV_VIZSG")
            If tb Is Nothing Then Return
            Dim d As Date, dob As Date? = Nothing
            If Date.TryParseExact(Person.GetDOB(report.RootID).Trim().TrimEnd("."c), {"yyyy.MM.dd", "yyyyMMdd", "yyyy-MM-dd"}, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then dob = d
            tb.Text = JogsiErvDate(group, dob, Today).ToString("yyyy.MM.dd")
        End Sub

        ''' <summary>
        ''' Sets the next examination date (element KOV_VIZSG) of a firearm fitness opinion from
        ''' the patient's age: the periods of the first driving group (see
        ''' <see cref="ErvPeriod"/>), which the firearm fitness rules take over; the group chosen
        ''' (ALKCSOP) does not change them.
        ''' </summary>
        Public Shared Sub SetLofvErvDate(report As nedReportForm, group As String)
            Dim tb = report?.GetReportElement("KOV_VIZSG")
            If tb Is Nothing Then Return
            Dim age = Person.CalcEletkor(Person.GetDOB(report.RootID), DateIntervals.Year)
            tb.Text = Today.AddYears(ErvPeriod(False, age)).ToString("yyyy.MM.dd")
        End Sub

        ''' <summary>
        ''' The years a fitness opinion is valid for at an age: group 1 (private drivers, and
        ''' firearm holders) 10 years under 40, 5 under 60, 3 under 70, then 2; group 2
        ''' (professional drivers) 5 years under 60, then 3.
        ''' </summary>
        Friend Shared Function ErvPeriod(group2 As Boolean, age As Integer) As Integer
            If group2 Then Return If(age < 60, 5, 3)
            If age < 40 Then Return 10
            If age < 60 Then Return 5
            If age < 70 Then Return 3
            Return 2
        End Function

        ''' <summary>
        ''' The next driving fitness examination date from the day of the examination: the period
        ''' of the group and age (<see cref="ErvPeriod"/>) moved to a birthday, for group 1 to
        ''' the first birthday on or after the end of the period, for group 2 to the last birthday
        ''' on or before it (28 February for 29 February in a common year). A group text holding
        ''' "2" or "II" is group 2. Without a date of birth the period alone counts.
        ''' </summary>
        Public Shared Function JogsiErvDate(group As String, dob As Date?, examDay As Date) As Date
            Dim g = If(group, "").Trim().ToUpperInvariant()
            Dim group2 = g.Contains("2") OrElse g.StartsWith("II")
            If Not dob.HasValue Then Return examDay.AddYears(ErvPeriod(group2, 0))
            Dim b = dob.Value
            Dim age = examDay.Year - b.Year - If(examDay.Month < b.Month OrElse (examDay.Month = b.Month AndAlso examDay.Day < b.Day), 1, 0)
            Dim deadline = examDay.AddYears(ErvPeriod(group2, age))
            Dim birthday = Function(y As Integer) New Date(y, b.Month, Math.Min(b.Day, Date.DaysInMonth(y, b.Month)))
            Dim d = birthday(deadline.Year)
            If Not group2 AndAlso d < deadline Then d = birthday(deadline.Year + 1)
            If group2 AndAlso d > deadline Then d = birthday(deadline.Year - 1)
            Return d
        End Function

#End Region

        Private Shared Function Str(v As Object) As String
            Return If(v Is Nothing OrElse IsDBNull(v), "", v.ToString())
        End Function

        Private Shared Function Lng(v As Object) As Long
            Dim l As Long
            If v Is Nothing OrElse IsDBNull(v) OrElse Not Long.TryParse(v.ToString(), l) Then Return 0
            Return l
        End Function

        Private Shared Function Int(v As Object) As Integer
            Return CInt(Lng(v))
        End Function

    End Class

    ''' <summary>
    ''' NucleusApp.Sablonok lives here, as an extension of the application object rather than a
    ''' member of it: the front-end files that import the class NucleusApplication also call the
    ''' template class telroZo.Nucleus.Common.Sablonok by its bare name, which a member of the
    ''' same name would make ambiguous.
    ''' </summary>
    Public Module NucleusApplicationSablonok

        ''' <summary>
        ''' The F1 list of a field whose list is a template list (the Lists row Name 'Sablonok',
        ''' Code <paramref name="listName"/>, has ListType 'Xml'): a menu of the templates (the
        ''' list's codes, those containing the field's text when any do) opens at the panel, and
        ''' the one chosen sets the panel's controls. True when the field was such a template
        ''' field (then the caller's own look-ups are skipped; <paramref name="list"/> stays as it
        ''' is), False for any other field.
        ''' </summary>
        <Extension>
        Public Function Sablonok(app As NucleusApplication, listName As String, parent As Control, text As String, ByRef list As List(Of String)) As Boolean
            Dim c = app.DBConn?.DBClient
            If c Is Nothing OrElse parent Is Nothing Then Return False
            Dim kind = c.RunParametricScalar("SELECT ListType FROM Lists WHERE Name='Sablonok' AND Code=@Name", "@Name", If(listName, ""))
            If kind Is Nothing OrElse IsDBNull(kind) OrElse Not String.Equals(CStr(kind), "Xml", StringComparison.OrdinalIgnoreCase) Then Return False
            Dim codes = c.RunSqlToList("SELECT Code FROM Lists WHERE Name=@Name ORDER BY Code", "@Name", listName)
            Dim hits = codes.Where(Function(s) s.IndexOf(If(text, ""), StringComparison.CurrentCultureIgnoreCase) >= 0).ToList()
            If hits.Count > 0 Then codes = hits
            Dim menu As New ContextMenuStrip
            For Each code In codes
                menu.Items.Add(code, Nothing, Sub()
                                                  Dim xml = c.RunParametricScalar("SELECT Value FROM Lists WHERE Name=@Name AND Code=@Code", "@Name", listName, "@Code", code)
                                                  If xml IsNot Nothing AndAlso Not IsDBNull(xml) Then NucleusApplication.ApplyTemplate(parent, CStr(xml))
                                              End Sub)
            Next
            If codes.Count > 0 Then menu.Show(parent, New Point(0, 0))
            Return True
        End Function

    End Module

End Namespace
