' Builds the printable documents for a patient. NewReport and NewRtfDoc turn a sender into a root
' ID and an optional record ID, launch a report or RTF document through NucleusApp, and prefill it
' with CollectFormData. Each then applies per-name adjustments, shows the document and registers
' it with FormMgr. Some document types first run their own selection dialog. For HaziorvIg names,
' PrintHaziOrvIg launches the report itself, and NewReport sets Version to -1 so that it does not
' launch a second one. BeutGyorsTolt writes referral text from a wizard panel, and FillKabszRend
' seeds numbering fields.
Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.EESZTComm

Partial Public Class NucleusGP

    ''' <summary>
    ''' The sender may be an Int64 root ID or an nedForm. Any other sender is cast to nedFormPanel,
    ''' and its FindForm must be an nedForm. The function returns Nothing after a warning or when
    ''' the launch yields no report. A Version of 0 means the newest active version found in
    ''' Resources.
    ''' </summary>
    Friend Function NewReport(sender As Object, RName As String, RVersion As Int32, VizsglapNeeded As Boolean, ReportTitle As String) As nedReportForm
        Dim Root, Rec As Int64

        Dim nForm As nedForm = Nothing
        Dim nPanel As nedFormPanel
        Dim ReportName As String = RName
        Dim Version As Int32 = RVersion
        Dim nReport As nedReportForm = Nothing
        Dim OpenInCrtl As Boolean = False
        Dim RSZ As String = ""

        ' With an Int64 sender, VizsglapNeeded is ignored and nForm stays Nothing, so any later
        ' warning is shown without an owner form.
        If TypeOf sender Is Int64 Then
            Root = sender
            Rec = 0
        Else
            If TypeOf sender Is nedForm Then
                nForm = sender
            Else
                ' A sender that is neither Int64 nor nedForm must be a nedFormPanel, because CType
                ' throws for other types.
                nForm = DirectCast(CType(sender, nedFormPanel).FindForm, nedForm)
            End If

            ' The document belongs to the examination sheet, which needs a record ID. An unsaved
            ' sheet (RecordID 0) stops creation and returns Nothing. A card without a sheet gives
            ' the document to its patient.
            If VizsglapNeeded And nForm IsNot Nothing Then
                nPanel = nForm.FindPanel("BETEGFORGNAPLO")
                If nPanel IsNot Nothing Then
                    If nPanel.RecordID > 0 Then
                        Root = nForm.ExtraID
                        Rec = nPanel.RecordID
                    Else
                        NucleusApplication.ShowWarrning("Dokumentum írása", "A dokumentum készítése előtt a vizsgálati lapot el kell menteni!", nForm)
                        Exit Function
                    End If
                Else
                    ' A form without the BETEGFORGNAPLO panel leaves Rec at its default of 0, so
                    ' the document is tied to the patient only.
                    Root = nForm.ExtraID
                End If
            Else
                Root = nForm.ExtraID
                Rec = 0
            End If
        End If

        ' "OrvBeut_F2+" is an alias for version 1 of OrvBeut_F2. OpenInCrtl makes the code fill
        ' the Szöveg box from BeutGyorsTolt after the report is shown.
        If RName = "OrvBeut_F2+" Then
            ReportName = "OrvBeut_F2"
            Version = 1
            OpenInCrtl = True
        ElseIf RName.StartsWith("HaziorvIg") Then
            nReport = PrintHaziOrvIg(Root, RName)
            Version = -1
        ElseIf RName = "KABSZREND" Then
            ' KABSZREND needs the root to have a card whose Type starts with "Törzs" in the
            ' logged-in user's practice. That card's RecordKey is kept in RSZ for FillKabszRend.
            ' No match gives "", which stops creation with a warning.
            RSZ = If(NucleusApp.DBConn.RunScalarQry($"SELECT D.RecordKey FROM Data D INNER JOIN Kartonok K ON D.ID=K.Root AND K.Type like 'Törzs%' AND D.ID={Root} AND K.Prx={NucleusApp.LoggedInUser.Praxis}"), "")
            If RSZ = "" Then
                NucleusApplication.ShowWarrning("Dokumentum írása", "Ellenőrzött szert csak saját beteg részére rendelhet!", nForm)
                Exit Function
            End If
        End If
        ' The lookup takes the highest Version with Status > 0 for this report name. When there is
        ' none, Coalesce returns 0 and that 0 is passed on to LaunchReport.
        If Version = 0 Then
            Version = If(NucleusApp.DBConn.RunScalarQry($"SELECT Coalesce(Max(Version),0) FROM Resources WHERE ResourceType='nedReport' AND ResourceName='{Replace(ReportName, "'", "''")}' and Status>0"), 0)
        End If

        ' Only -1 skips the launch. Every other value, including a 0 from the lookup, goes to
        ' LaunchReport together with the AutoSave option.
        If Version <> -1 Then
            nReport = NucleusApp.LaunchReport(ReportName, Version, Root, Rec, ReportTitle, NucleusApp.GlobalOptions.AutoSave)
        End If
        If nReport IsNot Nothing Then
            ' For OrvIgaz_F1 the user may pick an RTF template from list RTFSablonokI. The dialog
            ' returns a 1-based index, and 0 means no choice. For example, vL = 2 selects
            ' ValasztList(1), whose Value replaces the Szöveg box; UpdateFormFields then runs over
            ' the box's plain text.
            If RName = "OrvIgaz_F1" Then
                Dim ValasztList As List(Of String) = NucleusApp.DBConn.RunSqlToList("SELECT Code FROM Lists WHERE Name='RTFSablonokI'")
                If ValasztList.Count > 0 Then
                    Dim Val As New ValasztasDlg
                    Dim vL As Integer = Val.ShowDialog("Igazolás sablonok", NucleusApp.GUI.DPIScale, ValasztList.ToArray)
                    If vL > 0 Then
                        Dim nRtbCtlr = CType(nReport.GetReportElement("Szöveg"), nedRichTextBoxCtlr)
                        nRtbCtlr.Rtf = NucleusApp.DBConn.RunScalarQry($"SELECT Value FROM Lists WHERE Name='RTFSablonokI' AND Code='{Replace(ValasztList(vL - 1), "'", "''")}'")
                        nReport.UpdateFormFields(nRtbCtlr.Text)
                    End If

                End If

            End If
            ' Field values are collected from the report's own panel, title and IDs. They are
            ' applied only when CollectFormData returns an array.
            Dim FieldVals As String() = CollectFormData(nReport.GetReportPanel, nReport.GetFormFields, nReport.Title, nReport.RecordID, nReport.RootID, nReport.ParentID)
            If FieldVals IsNot Nothing Then
                nReport.PopulateFormFields(FieldVals)
            End If
            ' The report-specific fillers run after the generic prefill and before Show. FINDRISC2
            ' also receives nForm, which is Nothing for an Int64 sender.
            If nReport.ReportName = "FINDRISC2" Then
                FillFindRisc(nReport, nForm)
            End If
            If nReport.ReportName.StartsWith("GyTamIg") Then
                FillGyTamIg(nReport)
            End If
            If nReport.ReportName = "KABSZREND" Then
                FillKabszRend(nReport, RSZ)
            End If
            ' For the OrvBeut_F2+ alias, BeutGyorsTolt is called only after Show, so its dialog
            ' opens over a visible report. It then writes TOV_OK, BNO and KGY_KOD into that
            ' report's panel.
            nReport.Show()
            If OpenInCrtl Then
                Dim rtb As RichTextBox = CType(nReport.GetReportElement("Szöveg"), RichTextBox)
                rtb.Rtf = BeutGyorsTolt(Root, Rec, nReport.GetReportPanel())
                rtb.Select()
            End If
            ' The report is registered with FormMgr only after it has been filled and shown. The
            ' two name-specific calls after it work on the registered report.
            NucleusApp.FormMgr.Add(nReport)
            If RName = "JogsiAlkVel" Then NucleusApplication.SetJogsiErvDate(nReport, nReport.GetReportElement("EUCSOP").Text)
            If RName = "HajoAlkVel" Then SetHajosErvDate(nReport)
        End If
        Return nReport
    End Function

    ''' <summary>
    ''' Creates at most one rtf_CoVStat document for the latest case record. A case ID of 0 or less
    ''' does nothing. A FindDocument result of -1 means no such document exists yet; otherwise the
    ''' user gets a warning instead. The result is always False.
    ''' </summary>
    Private Function NewCoVidStat(root As Int64, naplo As Naplo) As Boolean
        Dim Rec As Int64 = NucleusApp.GetLastCoVidCase(root)
        If Rec > 0 Then
            If NucleusApplication.FindDocument("rtf_CoVStat", root, Rec, True) = -1 Then
                ' Passing the root as Int64 makes NewRtfDoc use Rec = 0. The case record is
                ' attached afterwards through ParentID, and the naplo through RefObject.
                Dim nDoc = NewRtfDoc(root, "rtf_CoVStat", 1, False, "CoVid státuszlap")
                nDoc.RefObject = naplo
                nDoc.ParentID = Rec
            Else
                NucleusApplication.ShowWarrning("CoVid követés", "Az aktuális megjelenéshez már készült státuszlap", naplo)
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Same sender rules as NewReport.
    ''' Returns Nothing when the sheet is unsaved or the launch fails.
    ''' </summary>
    Friend Function NewRtfDoc(sender As Object, RName As String, RVersion As Int32, VizsglapNeeded As Boolean, ReportTitle As String) As RTFDocument
        Dim Root, Rec As Int64

        Dim nForm As nedForm
        Dim nPanel As nedFormPanel
        Dim ReportName As String = RName
        Dim Version As Int32 = RVersion
        Dim nReport As RTFDocument = Nothing

        ' nForm has no initializer, so the Int64 path sets it to Nothing explicitly.
        If TypeOf sender Is Int64 Then
            Root = sender
            Rec = 0
            nForm = Nothing
        Else
            If TypeOf sender Is nedForm Then
                nForm = sender
            Else
                nForm = DirectCast(CType(sender, nedFormPanel).FindForm, nedForm)
            End If

            If VizsglapNeeded And nForm IsNot Nothing Then
                nPanel = nForm.FindPanel("BETEGFORGNAPLO")
                If nPanel IsNot Nothing Then
                    If nPanel.RecordID > 0 Then
                        Root = nForm.ExtraID
                        Rec = nPanel.RecordID
                    Else
                        ' Unlike NewReport, this path warns with a plain MsgBox that has no owner
                        ' form.
                        MsgBox("A dokumentum készítése előtt a vizsgálati lapot el kell menteni!", MsgBoxStyle.Exclamation, "Dokumentum készítés")
                        Exit Function
                    End If
                Else
                    Root = nForm.ExtraID
                End If
            Else
                Root = nForm.ExtraID
                Rec = 0
            End If
        End If
        ' The version is passed as given; there is no newest-version lookup here. The call adds
        ' OrvosInfo and passes False where NewReport passes the AutoSave option.
        nReport = NucleusApp.LaunchRTFDoc(ReportName, Version, Root, Rec, OrvosInfo, ReportTitle, False)
        If nReport IsNot Nothing Then

            ' Here the document is shown before it is prefilled, which is the reverse of the order
            ' in NewReport.
            nReport.Show()
            Dim FieldVals As String() = CollectFormData(nReport.GetReportPanel, nReport.GetTextFields, nReport.Title, nReport.RecordID, nReport.RootID, nReport.ParentID)
            If FieldVals IsNot Nothing Then
                nReport.PopulateTextFields(FieldVals)
            End If
            NucleusApp.FormMgr.Add(nReport)
            ' The branches are tested in order and only the first match applies. An exact
            ' "rtf_Iga" therefore gets only the A5 setup, while names starting with "rtf_Igaz"
            ' reach the last branch. ALKFOK is set before content protection is switched on.
            If ReportName = "rtf_Jogsi" Then
                nReport.SetTextField("ALKFOK", "I. fokú")
                nReport.SetProtection(RTFDocument.Protection.ProtectForContent)
            ElseIf ReportName = "rtf_Iga" Then
                nReport.SetToA5()
            ElseIf ReportName.StartsWith("rtf_Beut") Then
                nReport.EnableEESZT(False)
                nReport.SetTextField("TEK", "Területi ellátásra kötelezett")
                nReport.ConfigureMenuItems(True, True, True)
                ' The template menus for Beut and Igaz documents get RtfSablonCallBack. The LBeut
                ' menu is added without a callback, and its "Vizsgálatkérő sablonok" edit item is
                ' disabled.
                nReport.AddSablonokMenu(Sablonok.GetList("RTFSablonokB", False), AddressOf RtfSablonCallBack)
            ElseIf ReportName.StartsWith("rtf_LBeut") Then
                nReport.DisableEditMenuItems("Vizsgálatkérő sablonok")
                nReport.AddSablonokMenu(Sablonok.GetList("LaborSablonE", False))
            ElseIf ReportName.StartsWith("rtf_Igaz") Then
                nReport.ConfigureMenuItems(True, False, True)
                nReport.AddSablonokMenu(Sablonok.GetList("RTFSablonokI", False), AddressOf RtfSablonCallBack)
            End If
        End If
        Return nReport

    End Function

    ''' <summary>
    ''' Shows the BeutWizz panel dialog and returns "" on cancel. On OK, non-empty TOV_OK, BNO and
    ''' the TOV_IR combo value are copied into the report panel; the combo value lands in KGY_KOD.
    ''' The function then renders an A4 portrait RTF with one section for each ticked checkbox.
    ''' RecID supplies complaints, status and diagnoses; RootID supplies history, chronic illnesses,
    ''' drugs and allergies.
    ''' </summary>
    Private Function BeutGyorsTolt(RootID As Int64, RecID As Int64, ReportPanel As nedFormPanel) As String
        Dim Title As String = "Beutaló írása"
        Dim dlgPanelName As String = "BeutWizz"
        Dim dlgRecID As Int64 = 0
        Dim FieldValue As String
        Dim rtfStr As String
        Dim fTNR As RtfWriter.FontDescriptor

        Dim pDlg As New PanelDialog(Title, dlgPanelName, dlgRecID, AddressOf CallBack, True, NucleusApp.GUI.KartScale, NucleusApp.GUI.DPIScale)
        If pDlg.ShowDialog = DialogResult.OK Then
            Dim nFormPanel As nedFormPanel = pDlg.GetDialogPanel()
            FieldValue = nFormPanel.GetControlValue("TOV_OK")
            If FieldValue <> "" Then
                ReportPanel.SetControlValue("TOV_OK", FieldValue)
            End If
            FieldValue = nFormPanel.GetControlValue("BNO")
            If FieldValue <> "" Then
                ReportPanel.SetControlValue("BNO", FieldValue)
            End If
            FieldValue = nFormPanel.GetComboValue("TOV_IR")
            If FieldValue <> "" Then
                ReportPanel.SetControlValue("KGY_KOD", FieldValue)
            End If
            Dim rdoc As New RtfWriter.RtfDocument(RtfWriter.PaperSize.A4, RtfWriter.PaperOrientation.Portrait, RtfWriter.Lcid.HUHU, "Courier New", 10)
            Dim par As RtfWriter.RtfParagraph
            fTNR = rdoc.createFont("Courier New")

            If nFormPanel.CBStat("P1") Then
                par = rdoc.addParagraph
                FieldValue = nFormPanel.GetControlValue("P1P")
                ' The "-- Intézet neve --" placeholder in P1P falls back to the TOV_IR control's
                ' value for the greeting.
                If FieldValue = "-- Intézet neve --" Then FieldValue = nFormPanel.GetControlValue("TOV_IR")
                par.AddText("Tisztelt " & FieldValue & "," & vbCrLf, fTNR, 11, RtfWriter.FontStyleFlag.Bold)
            End If
            ' This empty paragraph is added whether or not P1 is ticked, so it always separates
            ' the greeting from the sections.
            par = rdoc.addParagraph
            If nFormPanel.CBStat("P3") Then
                par = rdoc.addParagraph
                par.AddText("Jelen panaszok:" & vbCrLf, fTNR, 10, RtfWriter.FontStyleFlag.Bold)
                par.AddText(Kartonok.VizsgalatiLap.GetPanaszok(RecID, False) & vbCrLf)
            End If
            If nFormPanel.CBStat("P4") Then
                par = rdoc.addParagraph
                par.AddText("Status:" & vbCrLf, fTNR, 10, RtfWriter.FontStyleFlag.Bold)
                par.AddText(Kartonok.VizsgalatiLap.GetVizsgalatokFormatted(RecID, False) & vbCrLf)
            End If
            If nFormPanel.CBStat("P5") Then
                par = rdoc.addParagraph
                par.AddText("Diagnózis(ok):" & vbCrLf, fTNR, 10, RtfWriter.FontStyleFlag.Bold)
                par.AddText(NucleusApp.FormatDiagList(Kartonok.VizsgalatiLap.GetAktualisDiagList(RecID), False) & vbCrLf)
            End If
            If nFormPanel.CBStat("P6") Then
                par = rdoc.addParagraph
                par.AddText("Kórelőzmények:" & vbCrLf, fTNR, 10, RtfWriter.FontStyleFlag.Bold)
                par.AddText(GetKorelozmenyStr(RootID, False) & vbCrLf)
            End If
            If nFormPanel.CBStat("P7") Then
                par = rdoc.addParagraph
                par.AddText("A paciens ismert krónikus megbetegedései:" & vbCrLf, fTNR, 10, RtfWriter.FontStyleFlag.Bold)
                par.AddText(FormatKronbetegsList(Person.GetKronbetegsList(RootID, 0), False) & vbCrLf)
            End If
            If nFormPanel.CBStat("P8") Then
                par = rdoc.addParagraph
                ' This heading has no line break because CreateAllGyListRTF writes the drug list
                ' straight into rdoc, not into par. A new paragraph is then opened so that later
                ' sections follow the list.
                par.AddText("A paciens állandóan szedett gyógyszerei:", fTNR, 10, RtfWriter.FontStyleFlag.Bold)
                nedRecept.GyszerLists.CreateAllGyListRTF(rdoc, NucleusApplication.CreateAllGyogyszerList(RootID, False))
                par = rdoc.addParagraph
            End If
            If nFormPanel.CBStat("P9") Then
                par = rdoc.addParagraph
                par.AddText("A paciens ismert allergiái:" & vbCrLf, fTNR, 10, RtfWriter.FontStyleFlag.Bold)
                par.AddText(FormatAllergiakList(Person.GetAllergiakList(RootID), False, vbCrLf) & vbCrLf)
            End If
            If nFormPanel.CBStat("P10") Then
                par = rdoc.addParagraph
                ' The place name is followed by today's date formatted as year.month.day.
                par.AddText(NucleusApp.SzolgaltatoAdatok.Telepules & ", " & Date.Today.ToString("yyyy.MM.dd") & vbCrLf, fTNR, 11, RtfWriter.FontStyleFlag.Bold)
            End If
            If nFormPanel.CBStat("P11") Then
                par = rdoc.addParagraph
                ' Four tabs push the physician's line to the right.
                par.AddText(vbTab & vbTab & vbTab & vbTab & OrvosInfo.ToString())
            End If
            rtfStr = rdoc.render()

        Else
            rtfStr = ""
        End If
        Return rtfStr
    End Function

    ''' <summary>
    ''' Does nothing when AllGyogyszerList returns Nothing. The dialog lists each drug with an empty
    ''' fourth column. On OK with at least one drug checked, the code launches GyKivIg version 1
    ''' through NewReport and fills one page per checked drug. ReportData index n matches FieldStr
    ''' entry n: slots 3 to 8 change per drug, and the others are shared by all pages.
    ''' </summary>
    Private Sub PrintGyKivEng(RootID As Int64)
        Dim GyogyszerList As DataTable = Person.AllGyogyszerList(RootID)
        If GyogyszerList IsNot Nothing Then

            Dim Title As String = "Gyógyszer kiviteli igazolás nyomtatása"
            Dim dlgPanelName As String = "GyKivIg"
            Dim dlgRecID As Int64 = 0
            Dim RTText As String
            Dim GyList As nedListView
            Dim pDlg As New PanelDialog(Title, dlgPanelName, dlgRecID, AddressOf CallBack, True, NucleusApp.GUI.KartScale, NucleusApp.GUI.DPIScale)
            GyList = CType(pDlg.GetDialogPanel.GetControl("GYLIST", False), nedListView)
            For Each Row As DataRow In GyogyszerList.Rows
                GyList.Items.Add(New ListViewItem({Row("GYNEV"), Row("GYFORMA"), Row("ATCNEV"), "", Row("ADAG"), Row("DDD")}))
            Next
            pDlg.StartPosition = FormStartPosition.CenterScreen
            If pDlg.ShowDialog = DialogResult.OK Then
                If GyList.CheckedItems.Count > 0 Then
                    Dim FieldStr As New List(Of String) From {"Form.IGAZOLV", "Form.IDOTART", "Form.ERV", "Form.List.GYSZER", "Form.List.GYFORMA", "Form.List.HATO", "Form.List.HATO_MENNY", "Form.List.DOZIS", "Form.List.HATO_OSSZ", "Form.RENDIDO", "Form.MEGJEGYZES"}
                    Dim nreport As nedReportForm = NewReport(RootID, "GyKivIg", 1, False, Nothing)
                    ' The template RTF is captured before any field is filled, so every added page
                    ' starts from the empty layout.
                    RTText = CType(nreport.GetReportElement("TEXT"), RichTextBox).Rtf
                    Dim ReportData(10) As String
                    ReportData(0) = pDlg.GetDialogPanel.GetControlValue("IGSZAM")
                    ReportData(1) = pDlg.GetDialogPanel.GetControlValue("IDOTART")
                    ReportData(2) = pDlg.GetDialogPanel.GetControlValue("ERV")
                    ReportData(9) = pDlg.GetDialogPanel.GetControlValue("RENDIDO")
                    ReportData(10) = pDlg.GetDialogPanel.GetControlValue("MEGJEGYZES")
                    For i As Int32 = 0 To GyList.CheckedItems.Count - 1
                        ' Page i takes the drug values; with three checked drugs, page 0 is the
                        ' existing page and pages 1 and 2 are added here.
                        If i > 0 Then CType(nreport.AddNewEmptyPage(), RichTextBox).Rtf = RTText
                        ReportData(3) = GyList.CheckedItems(i).SubItems(0).Text
                        ReportData(4) = GyList.CheckedItems(i).SubItems(1).Text
                        ReportData(5) = GyList.CheckedItems(i).SubItems(2).Text
                        ReportData(6) = GyList.CheckedItems(i).SubItems(3).Text
                        ReportData(7) = GyList.CheckedItems(i).SubItems(4).Text
                        ReportData(8) = GyList.CheckedItems(i).SubItems(5).Text
                        nreport.PopulateFormFields(i, FieldStr, ReportData)
                    Next
                    FieldStr.Clear()
                End If

            End If
            pDlg.Dispose()
            GyogyszerList.Clear()
            GyogyszerList.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' Drugs and aids are listed pre-checked. After OK, unchecked rows are dropped from the
    ''' DataTables, which relies on list items having been added in row order. Cancel returns
    ''' Nothing. The dialog and both tables are disposed before the function returns.
    ''' </summary>
    Private Function PrintHaziOrvIg(RootID As Int64, reportname As String) As nedReportForm
        Dim GyogyszerList As DataTable = Person.AllGyogyszerList(RootID)
        Dim SzegedeszkozList As DataTable = Person.AllSegedeszkList(RootID)

        Dim Title As String = "Háziorvosi igazolás nyomtatása"
        Dim dlgPanelName As String = "HOrvIg"
        Dim dlgRecID As Int64 = 0
        Dim GyList As nedListView
        Dim pDlg As New PanelDialog(Title, dlgPanelName, dlgRecID, AddressOf CallBack, True, NucleusApp.GUI.KartScale, NucleusApp.GUI.DPIScale)
        Dim nReport As nedReportForm = Nothing

        If GyogyszerList IsNot Nothing Then
            GyList = CType(pDlg.GetDialogPanel.GetControl("GYLIST", False), nedListView)
            GyList.BeginUpdate()
            For Each Row As DataRow In GyogyszerList.Rows
                GyList.Items.Add(New ListViewItem({Row("GYNEV"), Row("GYFORMA"), Row("ATCNEV"), Row("ADAG")})).Checked = True
            Next
            GyList.EndUpdate()
        End If
        If SzegedeszkozList IsNot Nothing Then
            GyList = CType(pDlg.GetDialogPanel.GetControl("SGLIST", False), nedListView)
            GyList.BeginUpdate()
            For Each Row As DataRow In SzegedeszkozList.Rows
                GyList.Items.Add(New ListViewItem({Row("SNEV"), Row("ISO"), Row("ADAG")})).Checked = True
            Next
            GyList.EndUpdate()
        End If
        pDlg.StartPosition = FormStartPosition.CenterScreen
        If pDlg.ShowDialog = DialogResult.OK Then
            If GyogyszerList IsNot Nothing Then
                GyList = CType(pDlg.GetDialogPanel.GetControl("GYLIST", False), nedListView)
                ' Walking backwards means RemoveAt never shifts a row index that has not been
                ' visited yet.
                For i As Int32 = GyogyszerList.Rows.Count - 1 To 0 Step -1
                    If Not GyList.Items(i).Checked Then GyogyszerList.Rows.RemoveAt(i)
                Next
            End If
            If SzegedeszkozList IsNot Nothing Then
                GyList = CType(pDlg.GetDialogPanel.GetControl("SGLIST", False), nedListView)
                For i As Int32 = SzegedeszkozList.Rows.Count - 1 To 0 Step -1
                    If Not GyList.Items(i).Checked Then SzegedeszkozList.Rows.RemoveAt(i)
                Next
            End If
            If reportname = "HaziorvIg" Then
                ' With more than 13 drugs, version 2 splits the list: rows 0 to 12 go to
                ' ALL_GYOGYSZ and the rest to ALL_GYOGYSZ2. For example, 20 drugs print 13 in the
                ' first box and 7 in the second. Exactly 13 drugs still use version 1 with a
                ' single box.
                If GyogyszerList IsNot Nothing AndAlso GyogyszerList.Rows.Count > 13 Then
                    nReport = NucleusApp.LaunchReport("HaziorvIg", 2, RootID, 0, "Háziorvosi igazolás", NucleusApp.GlobalOptions.AutoSave)
                    CType(nReport.GetReportElement("ALL_GYOGYSZ"), RichTextBox).Rtf = nedRecept.GyszerLists.CreateAllGyIgazolRTF(GyogyszerList, 0, 12, False)
                    CType(nReport.GetReportElement("ALL_GYOGYSZ2"), RichTextBox).Rtf = nedRecept.GyszerLists.CreateAllGyIgazolRTF(GyogyszerList, 13, 999, False)
                Else
                    nReport = NucleusApp.LaunchReport("HaziorvIg", 1, RootID, 0, "Háziorvosi igazolás", NucleusApp.GlobalOptions.AutoSave)
                    CType(nReport.GetReportElement("ALL_GYOGYSZ"), RichTextBox).Rtf = nedRecept.GyszerLists.CreateAllGyIgazolRTF(GyogyszerList, 0, 99, False)
                End If
                CType(nReport.GetReportElement("ALL_SEGESZK"), RichTextBox).Rtf = nedRecept.GyszerLists.CreateAllSegEszkListRTF(Nothing, SzegedeszkozList)
            Else
                ' Aids are appended as drug-table rows so that HaziorvIg2 prints a single combined
                ' list (none when the patient has no aids). The positions written must match the
                ' drug table's column layout.
                For Each r As DataRow In If(SzegedeszkozList, New DataTable).Rows
                    ' Aid columns 0, 2, 3 and 4 fill drug-row positions 0, 3, 7 and 9, and every
                    ' other cell is an empty string.
                    GyogyszerList.Rows.Add({r(0), "", "", r(2), "", "", "", r(3), "", r(4), ""})
                Next
                nReport = NucleusApp.LaunchReport("HaziorvIg2", 1, RootID, 0, "Háziorvosi igazolás", NucleusApp.GlobalOptions.AutoSave)
                CType(nReport.GetReportElement("ALL_GYOGYSZ"), RichTextBox).Rtf = nedRecept.GyszerLists.CreateAllGyIgazolRTF2(GyogyszerList, 0, 99, False)
            End If

        End If
        ' Cleanup runs whether or not the user confirmed the dialog.
        pDlg.Dispose()
        If GyogyszerList IsNot Nothing Then
            GyogyszerList.Clear()
            GyogyszerList.Dispose()
        End If
        If SzegedeszkozList IsNot Nothing Then
            SzegedeszkozList.Clear()
            SzegedeszkozList.Dispose()
        End If
        Return nReport
    End Function

    ''' <summary>
    ''' Looks up this calendar year's newest KABSZREND document, ordered by descending ID. When
    ''' config "Ell.szer.ért.dok.számozás" is "1" the search covers all patients; otherwise it
    ''' covers only this root. The last two characters of that document's ERT_KOD seed SSZ.
    ''' </summary>
    Private Sub FillKabszRend(nReport As nedReportForm, RSZ As String)
        Dim ErtDok As TextBox = CType(nReport.GetReportElement("ERT_KOD"), TextBox)
        Dim lastDok As String
        Dim sSZ As String
        Dim nFormP As nedFormPanel = nReport.GetReportPanel

        If NucleusApp.DBConn.GetConfig("Ell.szer.ért.dok.számozás") = "1" Then
            lastDok = NucleusApp.DBConn.RunScalarQry("SELECT D2.XML FROM Dokumentumok D1 INNER JOIN Data D2 ON D1.ReportRecordID = D2.ID WHERE D1.ReportName='KABSZREND' AND DatePart(Year,D1.Created) = " & Today.ToString("yyyy") & " ORDER BY D1.ID Desc")
        Else
            lastDok = NucleusApp.DBConn.RunScalarQry("SELECT D2.XML FROM Dokumentumok D1 INNER JOIN Data D2 ON D1.ReportRecordID = D2.ID WHERE D1.ReportName='KABSZREND' AND D1.Root=" & nReport.RootID & " AND DatePart(Year,D1.Created) = " & Today.ToString("yyyy") & " ORDER BY D1.ID Desc")
        End If
        ' No earlier document yields "00" and leaves SSZ editable. A found number disables the SSZ
        ' control, so the user cannot change it.
        If lastDok Is Nothing Then
            sSZ = "00"
        Else
            sSZ = Right(XmlFunctions.GetXMLAttribute(lastDok, "ERT_KOD"), 2)
        End If

        ' RSZ must have at least five characters, because characters 1 to 4 are taken. For
        ' example, an RSZ of "A1234" gives "1234-?-", then the last two digits of the year, then
        ' "-??".
        ErtDok.Text = RSZ.Substring(1, 4) & "-?-" & Today.Year.ToString.Substring(2, 2) & "-??"
        nFormP.SetControlValue("SSZ", sSZ)
        If sSZ <> "00" Then nFormP.GetControl("SSZ", False).Enabled = False
    End Sub

End Class
