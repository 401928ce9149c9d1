Imports telroZo.Common.nedForms
Imports Rtf = telroZo.Common.nedReports.RtfWriter
Imports telroZo.Nucleus.Common

Namespace telroZo.Nucleus.Common.DataModel.Kartonok

    Partial Public Class VizsgalatiLap

        ''' <summary>The vital signs of the 'Vizsgalat' record, with their labels, in the order they are written.</summary>
        Private Shared ReadOnly VitalSigns As String(,) = {{"VERNYOMAS", "Vérnyomás"}, {"PULZUS", "Pulzus"}, {"LAZ", "Láz"}, {"TESTSULY", "Testsúly"},
            {"MAGASSAG", "Magasság"}, {"BMI", "BMI"}, {"VERCUK", "Vércukor"}, {"VEROX", "Véroxigén-szaturáció"}}

        Private Shared ReadOnly Property DB As DBConnection.NucleusDBConn
            Get
                Return NucleusApplication.NucleusApp.DBConn
            End Get
        End Property

        ''' <summary>
        ''' One text field of a record of the sheet <paramref name="recID"/>: the RTF attribute
        ''' <paramref name="attr"/> or its plain-text twin "_" &amp; attr; "" when there is none.
        ''' </summary>
        Private Shared Function SheetText(recID As Long, recordType As String, attr As String, asRtf As Boolean) As String
            Dim xml = DB.GetDataXML(recID, recordType)
            If String.IsNullOrEmpty(xml) Then Return ""
            Return XmlFunctions.GetXMLAttribute(xml, If(asRtf, attr, "_" & attr))
        End Function

        ''' <summary>The doctor's opinion (Diagnozis record, ORVOSIVELEMENY) of the sheet as RTF or as plain text; "" when none.</summary>
        Public Shared Function GetOrvosiVelemeny(recID As Long, Optional returnAsRtf As Boolean = True) As String
            Return SheetText(recID, "Diagnozis", "ORVOSIVELEMENY", returnAsRtf)
        End Function

        ''' <summary>The complaints (Panasz record, PANASZOK) of the sheet as RTF or as plain text; "" when none.</summary>
        Public Shared Function GetPanaszok(recID As Long, Optional returnAsRtf As Boolean = True) As String
            Return SheetText(recID, "Panasz", "PANASZOK", returnAsRtf)
        End Function

        ''' <summary>The therapy text (Terapia record, TERAPIAK) of the sheet as RTF or as plain text; "" when none.</summary>
        Public Shared Function GetTerapia(recID As Long, Optional returnAsRtf As Boolean = True) As String
            Return SheetText(recID, "Terapia", "TERAPIAK", returnAsRtf)
        End Function

        ''' <summary>
        ''' The examinations of the sheet (Vizsgalat record): a line of the vital signs filled in
        ''' ("Vérnyomás: … Pulzus: …") followed by the findings. As RTF the stored findings are
        ''' given unchanged when no vital sign is filled in. "" when the sheet has no record.
        ''' </summary>
        Public Shared Function GetVizsgalatokFormatted(recID As Long, Optional returnAsRtf As Boolean = True) As String
            Dim xml = DB.GetDataXML(recID, "Vizsgalat")
            If String.IsNullOrEmpty(xml) Then Return ""
            Dim rec As New DataXml(xml)
            Dim vitals As New List(Of String)
            For i = 0 To VitalSigns.GetLength(0) - 1
                Dim v = CStr(rec(VitalSigns(i, 0))).Trim()
                If v <> "" Then vitals.Add(VitalSigns(i, 1) & ": " & v)
            Next
            Dim line = String.Join("    ", vitals)
            Dim text = CStr(rec("_VIZSGALATOK"))
            If Not returnAsRtf Then Return If(line = "", text, line & If(text = "", "", vbCrLf & text))
            If line = "" Then Return CStr(rec("VIZSGALATOK"))
            Dim f = NucleusApplication.NucleusApp.GUI.RTFDocDefaultFont
            Dim doc As New Rtf.RtfDocument(Rtf.PaperSize.A4, Rtf.PaperOrientation.Portrait, Rtf.Lcid.Hungarian, f.FontFamily.Name, f.Size)
            Dim para = doc.addParagraph()
            para.AddText(line & vbCrLf)
            If text <> "" Then para.AddText(text)
            Return doc.render()
        End Function

        ''' <summary>The fields of a basic status record ('ST' row) with their labels, in the order they are written ("" label: the value alone).</summary>
        Private Shared ReadOnly StatusFields As String(,) = {
            {"MAGASSAG", "Testmagasság"}, {"TESTSULY", "Testsúly"}, {"DEREKKORF", "Derékkörfogat"}, {"FEJKORFOGAT", "Fejkörfogat"},
            {"MELLKORFOGAT", "Mellkas körfogat"}, {"VERCSOPORT", "Vércsoport"}, {"STATUS_KOLDOK", "Köldök"}, {"STATUS_BOR", "Bőr"},
            {"STATUS_NYHARTYA", "Nyálkahártya"}, {"STATUS_NYCSOMOK", "Nyirokcsomók"}, {"STATUS_GARAT", "Garat"}, {"STATUS_FOGAZAT", "Fogazat"},
            {"STATUS_HALLAS", "Hallás"}, {"STATUS_LATAS", "Látás"}, {"STATUS_EMLO", "Emlő"}, {"STATUS_MELLKAS", "Mellkas"},
            {"STATUS_SZIV", "Szív"}, {"STATUS_TUDO", "Tüdő"}, {"STATUS_HAS", "Has"}, {"STATUS_MAJ", "Máj"}, {"STATUS_LEP", "Lép"},
            {"STATUS_EREK", "Erek"}, {"STATUS_ERZEKSZ", "Érzékszervek"}, {"STATUS_MOZGASSZ", "Mozgásszervek"}, {"STATUS_CSIPOK", "Csípők"},
            {"STATUS_CSONTR", "Csontrendszer"}, {"STATUS_IZOMZAT", "Izomzat"}, {"STATUS_IVARSZ", "Húgy- és ivarszervek"},
            {"STATUS_IDEGRSZ", "Idegrendszer"}, {"STATUS_PSYCHOM", "Psychomotoros fejlettség"}, {"FEJL_REND", "Fejlődési rendellenességek"},
            {"STATUS_EGYEB", ""}}

        ''' <summary>
        ''' The basic status (the XML of an 'ST' row, e.g. <see cref="Person.GetStatus"/>) as text:
        ''' one "label: value" line per field filled in (the blood group with its Rh factor), under
        ''' the heading "Alapstátusz:" when <paramref name="withTitle"/>; "" when nothing is filled
        ''' in. As RTF the heading is bold.
        ''' </summary>
        ''' <param name="programOptions">The program options (Config ProgramOptions); the text does not depend on them.</param>
        Public Shared Function GetStatuszText(statusXml As String, returnAsRtf As Boolean, programOptions As String, withTitle As Boolean) As String
            If String.IsNullOrEmpty(statusXml) Then Return ""
            Dim rec As New DataXml(statusXml)
            Dim lines As New List(Of String)
            For i = 0 To StatusFields.GetLength(0) - 1
                Dim v = CStr(rec(StatusFields(i, 0))).Trim()
                If v = "" Then Continue For
                If StatusFields(i, 0) = "VERCSOPORT" Then v &= " RH. fakt.: " & CStr(rec("RHFAKTOR")).Trim()
                lines.Add(If(StatusFields(i, 1) = "", v, StatusFields(i, 1) & ": " & v))
            Next
            If lines.Count = 0 Then Return ""
            Dim text = String.Join(vbCrLf, lines) & vbCrLf
            If Not returnAsRtf Then Return If(withTitle, "Alapstátusz:" & vbCrLf, "") & text
            Dim f = NucleusApplication.NucleusApp.GUI.RTFDocDefaultFont
            Dim doc As New Rtf.RtfDocument(Rtf.PaperSize.A4, Rtf.PaperOrientation.Portrait, Rtf.Lcid.Hungarian, f.FontFamily.Name, f.Size)
            Dim para = doc.addParagraph()
            If withTitle Then para.AddText("Alapstátusz:" & vbCrLf, doc.createFont(f.FontFamily.Name), f.Size, Rtf.FontStyleFlag.Bold)
            para.AddText(text)
            Return doc.render()
        End Function

        ''' <summary>The diagnoses of the sheet (Diagnozis record, DIAGNOZIS list) as "BNO - name" lines.</summary>
        Public Shared Function GetAktualisDiagList(recID As Long) As List(Of String)
            Return XmlFunctions.GetXMLAllListItemsFormatted(DB.GetDataXML(recID, "Diagnozis"), "DIAGNOZIS", "{0} - {1}", "BNO", "BNO_NEV")
        End Function

        ''' <summary>
        ''' The first diagnosis of the sheet shown in <paramref name="form"/> (its saved
        ''' record): with <paramref name="kind"/> "0" the BNO code alone, otherwise "BNO - name";
        ''' "" when the sheet has no diagnosis.
        ''' </summary>
        Public Shared Function Get1stDiag(form As nedForm, kind As String) As String
            If form Is Nothing OrElse form.RecID <= 0 Then Return ""
            Dim xml = DB.GetDataXML(form.RecID, "Diagnozis")
            If kind = "0" Then Return XmlFunctions.GetXMLListFirstItemFormatted(xml, "DIAGNOZIS", "{0}", "BNO")
            Return XmlFunctions.GetXMLListFirstItemFormatted(xml, "DIAGNOZIS", "{0} - {1}", "BNO", "BNO_NEV")
        End Function

        ''' <summary>
        ''' The medicines prescribed on the sheet (Receptek rows with it as Parent), in the order
        ''' written: columns 0 Gyógyszer (name), 1 Adagolás (DOZIS), 2 Mennyiség (MENNYISEG).
        ''' </summary>
        Public Shared Function FelirtGyogyszerList(recID As Long) As DataTable
            Dim dt As New DataTable
            For Each c In {"Gyógyszer", "Adagolás", "Mennyiség"}
                dt.Columns.Add(c, GetType(String))
            Next
            Dim recs = DB.DBClient.RunSqlToTable("SELECT D.XML FROM Receptek R INNER JOIN Data D ON R.RecordID=D.ID WHERE R.Parent=@Parent ORDER BY R.ID", "@Parent", recID)
            If recs Is Nothing Then Return dt
            For Each r As DataRow In recs.Rows
                Dim x As New DataXml(If(IsDBNull(r(0)), "", CStr(r(0))))
                Dim name = CStr(x("GYOGYSZER_NEV"))
                If name = "" Then name = CStr(x("MAGISZT_NEV"))
                dt.Rows.Add(name, CStr(x("DOZIS")), CStr(x("MENNYISEG")))
            Next
            Return dt
        End Function

        ''' <summary>
        ''' The summary of an exam sheet as an RTF document: complaints, examinations, the
        ''' doctor's opinion with the diagnoses, and the therapy with the medicines prescribed.
        ''' </summary>
        ''' <param name="rootID">The patient.</param>
        ''' <param name="recID">The sheet.</param>
        ''' <param name="parentID">The sheet, when <paramref name="recID"/> is not given (0).</param>
        Public Shared Function GetVizsgLapRtf(rootID As Long, recID As Long, parentID As Long, fontName As String, fontSize As Integer) As String
            Dim doc As New Rtf.RtfDocument(Rtf.PaperSize.A4, Rtf.PaperOrientation.Portrait, Rtf.Lcid.Hungarian, fontName, fontSize)
            CreateVizsgLapContent(rootID, recID, parentID, doc, fontName, fontSize)
            Return doc.render()
        End Function

        ''' <summary>
        ''' Adds the summary of the sheet (see <see cref="GetVizsgLapRtf"/>) to
        ''' <paramref name="doc"/>: a bold heading for each part with its plain text.
        ''' </summary>
        Public Shared Sub CreateVizsgLapContent(rootID As Long, recID As Long, parentID As Long, doc As Rtf.RtfDocument, fontName As String, fontSize As Integer)
            Dim id = If(recID > 0, recID, parentID)
            Dim font = doc.createFont(fontName)
            Dim para = doc.addParagraph()
            Dim heading = Sub(t As String) para.AddText(t & ":" & vbCrLf, font, fontSize, Rtf.FontStyleFlag.Bold)
            heading("Panaszok")
            para.AddText(GetPanaszok(id, False) & vbCrLf & vbCrLf)
            heading("Vizsgálatok")
            para.AddText(GetVizsgalatokFormatted(id, False) & vbCrLf & vbCrLf)
            heading("Orvosi vélemény")
            Dim diags = GetAktualisDiagList(id)
            If diags.Count > 0 Then para.AddText(String.Join(vbCrLf, diags) & vbCrLf)
            para.AddText(GetOrvosiVelemeny(id, False) & vbCrLf & vbCrLf)
            heading("Terápia")
            Using gy = FelirtGyogyszerList(id)
                For Each r As DataRow In gy.Rows
                    para.AddText($"{r(0)} /{r(2)}/: {r(1)}" & vbCrLf, font, fontSize - 1)
                Next
            End Using
            para.AddText(GetTerapia(id, False) & vbCrLf & vbCrLf)
        End Sub

        ''' <summary>
        ''' The ID of the patient's exam sheet opened on <paramref name="datum"/> (yyyyMMdd or
        ''' yyyy.MM.dd; the latest of that day); 0 when there is none.
        ''' </summary>
        Public Shared Function GetVizsgId(rootID As Long, datum As String) As Long
            Dim day = If(datum, "").Replace(".", "").Replace("-", "").Trim()
            If day.Length > 8 Then day = day.Substring(0, 8)
            Dim v = DB.DBClient.RunParametricScalar("SELECT RecordID FROM Kartonok WHERE Root=@Root AND Type='VizsgalatiLap' AND DateOpen=@Day ORDER BY RecordID DESC", "@Root", rootID, "@Day", day)
            Return If(v Is Nothing OrElse IsDBNull(v), 0L, Convert.ToInt64(v))
        End Function

    End Class

End Namespace
