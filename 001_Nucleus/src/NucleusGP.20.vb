' Private handlers of the partial NucleusGP class, called from popups, form panels and buttons of
' the patient forms. Two handlers take the selection of a nedPopup and add it to a list view,
' either as OltasRec records on an examination sheet or as parsed rows, and then dispose the
' popup. Others fill a parent's data from a TAJ number, open a calendar popup for the return date,
' list macro keys by a numeric type, unlock the deregistration fields and open the EUCard dialog.
' PrintTorzsKart builds an RTF card from the form panels and the sections picked in a checkbox
' dialog, writes it to a temporary file and opens it.
#Region " Imports "

Imports DevComponents.DotNetBar
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common.DataModel.Kartonok
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus.EESZT

Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel

#End Region

Partial Public Class NucleusGP

#Region " Private members "

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' The sender must be a nedPopup whose target control is a nedListView on a nedForm whose
    ''' Content is a VizsgalatiLap, or the casts throw. Each non-empty selected string becomes one
    ''' OltasRec in BeadottOltasok, and empty strings are skipped.
    ''' </summary>
    Private Sub ProcessListViewOltasok(ByVal sender As Object, ByVal e As System.EventArgs)

        With DirectCast(sender, nedPopup)
            Dim oCtl() As String = .GetSelectionResult()

            Dim oltReg As VizsgalatiLap = DirectCast(CType(.GetTargetCtl(), nedListView).FindForm(), nedForm).Content

            Dim oRec As OltasRec
            For Each Ertek As String In oCtl
                If Ertek <> "" Then
                    oRec = New OltasRec(Ertek)
                    ' Each new record gets the owning table's TempID before it is added to the
                    ' Records collection.
                    oRec.SetTempID(oltReg.BeadottOltasok.Table.TempID)
                    oltReg.BeadottOltasok.Records.Add(oRec)
                End If
            Next

            ' The table is refreshed once, after the whole batch, not once per added record.
            oltReg.BeadottOltasok.Table.RefreshTable()

            ' The handler disposes the popup itself, so nothing may use the popup after this
            ' handler has run.
            .Dispose()

        End With

    End Sub

    ''' <summary>
    ''' Appends one three-column row to the target nedListView for each selected string, after first
    ''' dropping a trailing empty row.
    ''' </summary>
    Private Sub ProcessListViewSzures(ByVal sender As Object, ByVal e As EventArgs)

        With DirectCast(sender, nedPopup)
            Dim oCtl() As String = .GetSelectionResult()
            Dim nedLV As nedListView = DirectCast(.GetTargetCtl(), nedListView)

            Dim LVItem As ListViewItem
            Dim ind As Integer
            Dim str(2) As String
            ' Only the last row is checked. It is removed when IsEmptyRow reports it empty, so the
            ' new rows follow the existing data and not a blank placeholder.
            ind = nedLV.Items.Count - 1
            If nedLV.IsEmptyRow(ind) Then nedLV.Items.RemoveAt(ind)

            For ind = 0 To oCtl.Length - 1
                ' Column values are cut by position. Characters 2 to 4 go to the first column and
                ' everything from character 7 goes to the second, so for "[ABC] Text" the row is
                ' "ABC", "Text" and an empty third column.
                str(0) = Mid(oCtl(ind), 2, 3)
                str(1) = Mid(oCtl(ind), 7)
                str(2) = ""

                LVItem = New ListViewItem(str)
                nedLV.Items.Add(LVItem)
            Next

            .Dispose()

        End With

    End Sub

    ''' <summary>
    ''' Fills the mother's or father's fields from a TAJ. With Selection True the TAJ comes from the
    ''' patient search dialog, and otherwise it is the control's current text.
    ''' </summary>
    Private Sub GondTAJChanged(ByVal oPanel As nedFormPanel, ByVal Ctl As System.Windows.Forms.Control, ByVal Selection As Boolean)
        Dim TAJ As String

        If Selection Then
            Dim zkID As Long = NucleusApp.AppForms.BetegKereso.ShowDlg(False)

            ' A non-positive ID from the search dialog ends the handler without changing any
            ' field.
            If zkID <= 0 Then Exit Sub
            TAJ = CStr(NucleusApp.DBConn.RunScalarQry(String.Format("SELECT TAJ FROM TAJ WHERE ROOT={0}", zkID)))
        Else
            TAJ = Ctl.Text
        End If

        ' Only an 11-character value is looked up, the length of the spaced form "000 000 000".
        ' Any other length is silently ignored.
        If Len(TAJ) = 11 Then
            Dim oRec As Person = Person.GetPersonAct(Person.GetID(TAJ), True)
            ' A found person with an empty Nev counts as not found and goes to the TAJCheckCDV
            ' branch.
            If oRec IsNot Nothing AndAlso oRec.Nev <> "" Then

                ' Any control other than ANYA_TAJ is treated as the father side, so the APA_
                ' fields are filled.
                If Ctl.Name = "ANYA_TAJ" Then
                    oPanel.SetControlValue("ANYA_TAJ", oRec.TAJ)
                    oPanel.SetControlValue("ANYA_NEVE", oRec.Nev)
                    oPanel.SetControlValue("ANYA_ANEV", oRec.AnyjaNeve)
                    oPanel.SetControlValue("ANYA_LAKCIM", oRec.Lakcim)
                    oPanel.SetControlValue("ANYA_FOGL", oRec.Foglalkozas)
                    oPanel.SetControlValue("ANYA_SZULIDO", oRec.SzulIdo)
                Else
                    oPanel.SetControlValue("APA_TAJ", oRec.TAJ)
                    oPanel.SetControlValue("APA_NEVE", oRec.Nev)
                    oPanel.SetControlValue("APA_ANEV", oRec.AnyjaNeve)
                    oPanel.SetControlValue("APA_LAKCIM", oRec.Lakcim)
                    oPanel.SetControlValue("APA_FOGL", oRec.Foglalkozas)
                    oPanel.SetControlValue("APA_SZULIDO", oRec.SzulIdo)
                End If
            Else
                ' Runs when no named person matches, and passes the TAJ to TAJCheckCDV with True.
                Person.TAJCheckCDV(TAJ, True)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Opens a calendar popup anchored at the clicked control and positioned on the date in
    ''' VISSZA_DATUM.
    ''' </summary>
    Private Sub SelectVisszRendTime(ByVal tPanel As nedFormPanel, ByVal tCtl As System.Windows.Forms.Control)
        Dim Cal As New PraxisCalendar(Nothing)
        Dim CalCtl As New CalendarCtl(Cal, NucleusApp.AppConfig.DefCalSlot)
        Dim dt As Date = Today
        ' An empty or unparseable VISSZA_DATUM leaves the calendar on today.
        If IsDate(tPanel.GetControlValue("VISSZA_DATUM")) Then dt = CDate(tPanel.GetControlValue("VISSZA_DATUM"))
        CalCtl.SetDate(dt)
        CalCtl.UpdateEventsList()

        ' The VISSZA_DATUM control is handed to the calendar as TargetCtr, which links the popup
        ' to that field.
        CalCtl.TargetCtr = tPanel.GetControl("VISSZA_DATUM", False)

        NucleusApplication.ShowPopup(CalCtl, tCtl)
    End Sub


    ''' <summary>
    ''' Returns the RecordKey values of Makro records in key order. Text that does not parse as a
    ''' Long gives an empty list and no query, so only digits reach the SQL string.
    ''' </summary>
    Private Function CreateMakroList(ByVal Type As String) As List(Of String)
        Dim typeValue As Long
        If Not Long.TryParse(Type, typeValue) Then Return New List(Of String)
        ' A record is kept when its Version, combined with the number by the database's &
        ' operator, equals that same number.
        Return NucleusApp.DBConn.RunSqlToList("SELECT RecordKey FROM Data WHERE RecordType='Makro' AND Version & " & typeValue.ToString() & " = " & typeValue.ToString() & " ORDER BY RecordKey")
    End Function

    ''' <summary>
    ''' Unlocks the deregistration fields after two checks. Group-practice users may act only on
    ''' patients of their own Praxis, and the user must confirm.
    ''' </summary>
    Private Sub Kijelentkezes(ByVal nPanel As nedFormPanel)
        Dim oForm As nedForm = CType(nPanel.FindForm, nedForm)
        ' A panel that is not hosted on a nedForm does nothing.
        If oForm Is Nothing Then Exit Sub
        If NucleusApp.GroupPrx AndAlso NucleusApp.LoggedInUser.Praxis <> Person.GetPraxis(oForm.Content.PID) Then
            NucleusApplication.ShowWarrning("Paciens kijelentése", "Csak a saját betegét jelentheti ki a praxisból!", oForm)
            Exit Sub
        End If

        If NucleusApplication.ShowYesNoQuestion("Paciens kijelentése", "Biztos, hogy ki akarja jelenteni a pacienst?", oForm) Then
            With oForm.FindPanel("REGISZTER")
                ' The rename must come before SetControlMandatory, because the later calls address
                ' the controls by their new names.
                .RenameControl("_KIJELENT_IDO", "KIJELENT_IDO")
                .RenameControl("_KIJELENT_JC", "KIJELENT_JC")
                .ShowAll()

                .SetControlMandatory("KIJELENT_IDO", True)
                .SetControlMandatory("KIJELENT_JC", True)
            End With
        End If
    End Sub
    ''' <summary>
    ''' Opens the EUCard dialog modally for the panel's record root, with the existing EUCard
    ''' record's ID or 0 when none is found.
    ''' </summary>
    Private Sub ShowEUCard(ByVal tPanel As nedFormPanel, ByVal tButton As System.Windows.Forms.Control)
        Dim tRoot As Long = tPanel.RecordRoot
        Dim tID As Long = 0
        ' A root of zero or less means the record is not stored yet. Then no query runs and the
        ' dialog gets ID 0.
        If tRoot > 0 Then
            tID = CLng(NucleusApp.DBConn.RunScalarQry("SELECT ID FROM Data WHERE Root=" & CStr(tRoot) & " AND RecordType='EUCard'"))
        End If

        Dim oDlg As EUCard
        If tID > 0 Then
            oDlg = New EUCard(tButton, tRoot, tID)
        Else
            oDlg = New EUCard(tButton, tRoot, 0)
        End If
        oDlg.ShowDialog()
        ' The dialog is disposed as soon as ShowDialog returns.
        oDlg.Dispose()

    End Sub

    ''' <summary>
    ''' Builds the card as an RTF document, saves it under a random temp file name and opens it with
    ''' OpenFileExt. Ambulans switches the heading, leaves out the register and KOZGYOGYELL
    ''' sections, and prints TAJ and ID more selectively.
    ''' </summary>
    Private Sub PrintTorzsKart(ByVal tForm As nedForm, ByVal Ambulans As Boolean)
        Dim frmVisszDti As DateTime
        Dim toVisszDti As DateTime
        Dim rslt As Integer

        Dim oDlg As New CheckBoxDlg
        ' The result is read as bit flags: 1 medication, 2 last status, 4 vaccinations, 8
        ' appearances and 16 examination summaries. For example, rslt = 5 prints the medication
        ' and vaccination sections, and a negative result prints nothing.
        rslt = oDlg.ShowDialog("Törzskarton nyomtatása", "Nyomtatandó adatok:", NucleusApp.GUI.DPIScale, True, "*Gyógyszerelés nyomtatása", "*Alapstátusz nyomtatása", "*Oltások listája", "Megjelenések listájának nyomtatása", "Vizsgálati összefoglaló nyomtatása")

        ' The date range exists only when bit 16 is set. It must be read before the dialog is
        ' disposed, and it is used only under the same bit further down.
        If (rslt And 16) = 16 Then
            frmVisszDti = oDlg.DateFrom
            toVisszDti = oDlg.DateTo
        End If

        oDlg.Dispose()

        If rslt >= 0 Then

            ' A4 landscape, Hungarian LCID, with Courier New 11 as the default character format.
            ' The labels below are aligned with tabs on this monospaced font.
            Dim doc As New RtfWriter.RtfDocument(RtfWriter.PaperSize.A4, RtfWriter.PaperOrientation.Landscape, RtfWriter.Lcid.Hungarian)
            Dim para As RtfWriter.RtfParagraph

            ' Define some fonts
            Dim vonal As String = "- - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - -"
            Dim font As RtfWriter.FontDescriptor = doc.createFont("Courier New")
            doc.DefaultCharFormat.Font = font
            doc.DefaultCharFormat.FontSize = 11

            para = doc.addParagraph()
            para.Alignment = RtfWriter.Align.ParaCentered
            If Ambulans Then
                para.AddText("Ambuláns betegkarton", font, 13, RtfWriter.FontStyleFlag.Bold)
            Else
                para.AddText("Törzskarton ", font, 13, RtfWriter.FontStyleFlag.Bold)
            End If

            para = doc.addParagraph()
            para.Alignment = RtfWriter.Align.ParaLeft
            Dim tPanel As nedFormPanel, Ertek As String
            ' The register block, with register number, card dates and any deregistration, appears
            ' only on the non-ambulant card.
            If Not Ambulans Then
                tPanel = tForm.FindPanel("REGISZTER")

                para = doc.addParagraph()
                para.addCharFormat()
                para.AddText("Regiszterszám: ", font, 11, RtfWriter.FontStyleFlag.Bold)
                para.AddText(tPanel.GetControlValue("REGISZTERSZAM"))
                para.AddText(vbTab & vbTab & vbTab & vbTab & "Törzskarton kit. idő:", font, 11, RtfWriter.FontStyleFlag.Bold)
                ' The two-argument GetControlValue reads a control from another panel, here
                ' TORZSKARTON, without switching tPanel.
                para.AddText(tForm.GetControlValue("TORZSKARTON", "TORZSKART_KITOLT") & vbCrLf)
                para.AddText("Bejelentkezés ideje:", font, 11, RtfWriter.FontStyleFlag.Bold)
                para.AddText(tPanel.GetControlValue("BEJELENT_IDO"))
                para.AddText(vbTab & vbTab & "Érvényessége:", font, 11, RtfWriter.FontStyleFlag.Bold)
                para.AddText(vbTab & tForm.GetControlValue("TORZSKARTON", "TORZSKART_LEJAR") & vbCrLf)

                Ertek = tPanel.GetControlValue("KIJELENT_IDO")
                ' The deregistration line is printed only when KIJELENT_IDO has a value.
                If Not String.IsNullOrEmpty(Ertek) Then
                    para.AddText("A kijelentkezés ideje és jogcíme:", font, 11, RtfWriter.FontStyleFlag.Bold)
                    para.AddText(Ertek & ", " & tPanel.GetControlValue("KIJELENT_JC"))
                End If
            End If

            para = doc.addParagraph()
            ' A dashed line at size 8 separates each section from the next.
            para.AddText(vonal, font, 8, RtfWriter.FontStyleFlag.Bold)

            para = doc.addParagraph()
            tPanel = tForm.FindPanel("SZEMADAT")
            para.AddText("Név:", font, 11, RtfWriter.FontStyleFlag.Bold)
            para.AddText(vbTab & vbTab & vbTab & vbTab & vbTab & tPanel.GetControlValue("CSALADI_NEV") & " " & tPanel.GetControlValue("KERESZTNEV") & vbCrLf)
            para.AddText("Szül.kori név:", font, 11, RtfWriter.FontStyleFlag.Bold)
            para.AddText(vbTab & vbTab & vbTab & tPanel.GetControlValue("SZULKORI_NEV") & vbCrLf)
            para.AddText("Anyja neve:", font, 11, RtfWriter.FontStyleFlag.Bold)
            para.AddText(vbTab & vbTab & vbTab & tPanel.GetControlValue("ANYJA_NEVE") & vbCrLf)
            para.AddText("Születési helye és ideje:", font, 11, RtfWriter.FontStyleFlag.Bold)
            para.AddText(vbTab & tPanel.GetControlValue("SZUL_HELY") & ", " & tPanel.GetControlValue("SZUL_IDO") & vbCrLf)
            para.AddText("Állampolgársága:", font, 11, RtfWriter.FontStyleFlag.Bold)
            para.AddText(vbTab & vbTab & vbTab & tPanel.GetControlValue("ALLAMPOLGARSAG") & vbCrLf)

            If Ambulans Then
                Ertek = tPanel.GetControlValue("TAJSZAM")
                ' In ambulant mode the all-zero TAJ is skipped, and so is an empty SZEM_AZON. The
                ' non-ambulant branch prints TAJSZAM unconditionally.
                If Ertek <> "000 000 000" Then
                    para.AddText("Magyar TAJ azonosító:", font, 11, RtfWriter.FontStyleFlag.Bold)
                    para.AddText(vbTab & vbTab & Ertek & vbCrLf)
                End If
                Ertek = tPanel.GetControlValue("SZEM_AZON")
                If Ertek <> "" Then
                    para.AddText("Személyi azonosító:", font, 11, RtfWriter.FontStyleFlag.Bold)
                    para.AddText(vbTab & vbTab & Ertek & ": " & tPanel.GetControlValue("AZON_SZ"))

                End If
            Else
                para.AddText("Magyar TAJ azonosító:", font, 11, RtfWriter.FontStyleFlag.Bold)
                para.AddText(vbTab & vbTab & tPanel.GetControlValue("TAJSZAM"))
                para = doc.addParagraph()
                para.AddText(vonal, font, 8, RtfWriter.FontStyleFlag.Bold)

                para = doc.addParagraph()
                tPanel = tForm.FindPanel("KOZGYOGYELL")
                Ertek = tPanel.GetControlValue("KOZGYOGYELL")
                ' The checkbox value is compared as text with CStr(True). The card number and
                ' validity print only when it matches.
                If Ertek = CStr(True) Then
                    para.AddText("Közgyógyigazolvány száma:", font, 11, RtfWriter.FontStyleFlag.Bold)
                    para.AddText(vbTab & tPanel.GetControlValue("KGY_SZAM"))
                    para.AddText(vbTab & vbTab & "Érvényessége:", font, 11, RtfWriter.FontStyleFlag.Bold)
                    para.AddText(vbTab & tPanel.GetControlValue("KGY_ERV"))

                End If
            End If

            para = doc.addParagraph()
            para.AddText(vonal, font, 8, RtfWriter.FontStyleFlag.Bold)

            para = doc.addParagraph()
            tPanel = tForm.FindPanel("ALL_CIM")
            para.AddText("Állandó lakóhely:", font, 11, RtfWriter.FontStyleFlag.Bold)
            para.AddText(vbTab & tPanel.GetControlValue("IR_SZAM") & " " & tPanel.GetControlValue("HELYSEG") & ", " & tPanel.GetControlValue("CIMSOR1") & vbCrLf)
            para.AddText(vbTab & vbTab & vbTab & vbTab & tPanel.GetControlValue("CIMSOR2") & vbCrLf)
            tPanel = tForm.FindPanel("IDG_CIM")
            ' The temporary address appears only when both the postal code and the locality are
            ' filled.
            If tPanel.GetControlValue("IR_SZAM") <> "" AndAlso tPanel.GetControlValue("HELYSEG") <> "" Then
                para.AddText("Ideiglenes lakóhely:", font, 11, RtfWriter.FontStyleFlag.Bold)
                para.AddText(vbTab & tPanel.GetControlValue("IR_SZAM") & " " & tPanel.GetControlValue("HELYSEG") & ", " & tPanel.GetControlValue("CIMSOR1") & vbCrLf)
                para.AddText(vbTab & vbTab & vbTab & vbTab & tPanel.GetControlValue("CIMSOR2"))
            End If

            para = doc.addParagraph()
            para.AddText(vonal, font, 8, RtfWriter.FontStyleFlag.Bold)

            para = doc.addParagraph()
            tPanel = tForm.FindPanel("MUNKAHELY")
            ' When the MUNKAHELY panel is missing, both the work section and its separator are
            ' left out.
            If tPanel IsNot Nothing Then
                para.AddText("Foglalkozása:", font, 11, RtfWriter.FontStyleFlag.Bold)
                para.AddText(vbTab & tPanel.GetControlValue("FOGLALKOZAS") & vbCrLf)
                para.AddText("Munkahely neve:", font, 11, RtfWriter.FontStyleFlag.Bold)
                para.AddText(vbTab & tPanel.GetControlValue("MUNKAHELY") & vbCrLf)
                para.AddText("Címe:", font, 11, RtfWriter.FontStyleFlag.Bold)
                para.AddText(vbTab & vbTab & tPanel.GetControlValue("IR_SZAM") & " " & tPanel.GetControlValue("HELYSEG") & ", " & tPanel.GetControlValue("CIMSOR1"))

                para = doc.addParagraph()
                para.AddText(vonal, font, 8, RtfWriter.FontStyleFlag.Bold)
            End If

            para = doc.addParagraph()
            para.AddText("Krónikus betegségek:" & vbCrLf, font, 11, RtfWriter.FontStyleFlag.Bold)
            ' The list sections are built from each panel's list view through
            ' GetListViewContentFormatted, using the format string and separator shown.
            para.AddText(tForm.FindPanel("KRON_BETEGSEGEK").GetListViewContentFormatted("_KRONBET", "{2}: {1} - {0}", vbCrLf))
            para.AddText(vbCrLf)

            para.AddText("Ismert allergiák:" & vbCrLf, font, 11, RtfWriter.FontStyleFlag.Bold)
            para.AddText(tForm.FindPanel("ALLERGIAK").GetListViewContentFormatted("_ALT_ALLERGIAK", "{1}", ", "))
            para.AddText(vbCrLf)
            para.AddText(tForm.FindPanel("ALLERGIAK").GetListViewContentFormatted("_GYOGYSZ_ALLERGIAK", "{1}", ", "))
            para.AddText(vbCrLf & vbCrLf)


            para.AddText("Gondozások:" & vbCrLf, font, 11, RtfWriter.FontStyleFlag.Bold)
            para.AddText(tForm.FindPanel("GONDOZASOK").GetListViewContentFormatted("_Gondozások", "{1}: {4} BNO: {5}", vbCrLf))
            para.AddText(vbCrLf)

            para.AddText("Fontosabb korábbi betegségek:" & vbCrLf, font, 11, RtfWriter.FontStyleFlag.Bold)
            para.AddText(tForm.FindPanel("KOR_BETEGSEGEK").GetListViewContentFormatted("_KORBET", "{2}: {1} - {0} /{3}/", vbCrLf))

            para.AddText(vbCrLf)
            para.AddText(tForm.GetControlValue("KORELOZMENYEK", "KORELOZMENYEK"))

            ' tPanel is reset to SZEMADAT because the optional sections below use its RecordRoot
            ' as the patient root, and the previous steps left it pointing at other panels.
            tPanel = tForm.FindPanel("SZEMADAT")

            If ((rslt And 1) = 1) Then
                '' Patika/gyógyszer lista
                para = doc.addParagraph()
                para.AddText(vonal, font, 8, RtfWriter.FontStyleFlag.Bold)
                para = doc.addParagraph()
                para.AddText("Állandó gyógyszerek és segédeszközök" & vbCrLf, font, 11, RtfWriter.FontStyleFlag.Bold)
                ' The paragraph's default size drops to 8 before the list helper writes its
                ' content into doc.
                para.DefaultCharFormat.FontSize = 8
                telroZo.Nucleus.nedRecept.GyszerLists.CreateAllGyListRTF(doc, NucleusApplication.CreateAllGyogyszerList(tPanel.RecordRoot, False))

                para = doc.addParagraph()
                para.DefaultCharFormat.FontSize = 8
                telroZo.Nucleus.nedRecept.GyszerLists.CreateAllSegEszkListRTF(doc, Person.AllSegedeszkList(tPanel.RecordRoot))

            End If

            If ((rslt And 2) = 2) Then
                '' Utolsó alapstátusz
                para = doc.addParagraph()
                para.AddText(vonal, font, 8, RtfWriter.FontStyleFlag.Bold)
                ' The formatted last status is appended to the same paragraph as the separator,
                ' with no new paragraph between them.
                para.AddText(FormatAlapstatuszRTF(Person.GetLastStatus(tPanel.RecordRoot), doc))
            End If

            '' Oltások listája
            If ((rslt And 4) = 4) Then
                para = doc.addParagraph()
                para.AddText(vonal, font, 8, RtfWriter.FontStyleFlag.Bold)
                para = doc.addParagraph()
                para.AddText("Védőoltások listája:" & vbCrLf, font, 11, RtfWriter.FontStyleFlag.Bold)
                ' FormatOltasokRtf writes the vaccination list directly into doc from the form's
                ' Content.
                FormatOltasokRtf(doc, tForm.Content)
            End If

            '' Megjelenések
            If (rslt And 8) = 8 Then
                ' The appearance list is copied from the on-screen list view, so it prints exactly
                ' the rows the view currently holds. Each item is read by subitem index 0 to 3.
                Dim tView As nedTableView = CType(tForm.FindPanel("MEGJELENESEK").GetControl("_MEGJELENESEK", False), nedTableView)
                Dim dt As New DataTable

                para = doc.addParagraph()
                para.AddText(vonal, font, 8, RtfWriter.FontStyleFlag.Bold)
                para = doc.addParagraph()
                para.AddText("Megjelenések listája:" & vbCrLf, font, 11, RtfWriter.FontStyleFlag.Bold)

                dt.Columns.Add("IDO", GetType(String))
                dt.Columns.Add("NAPLOSSZ", GetType(String))
                dt.Columns.Add("ELL_OK", GetType(String))
                dt.Columns.Add("BNO", GetType(String))

                For Each it As ListViewItem In CType(tView.TableControl, ListView).Items
                    dt.Rows.Add(it.SubItems(0).Text, it.SubItems(1).Text, it.SubItems(2).Text, it.SubItems(3).Text)
                Next

                Dim tbl As New RTFTable(dt.DefaultView, "Courier New", 8, 999)
                tbl.SetColumns(New String() {"Dátum, időpont", "Naplóssz.", "Ellátás oka", "Elsődleges diagnózis"})
                ' The four column widths add up to 92 and follow the order of the headers set just
                ' above.
                tbl.SetColumnsWidths(New Integer() {16, 11, 27, 38})
                tbl.GenerateNextPage(doc)
                ' The temporary table is cleared and disposed once GenerateNextPage has written it
                ' into doc.
                dt.Clear()
                dt.Dispose()

            End If

            '' Vizsgálati lapok
            If (rslt And 16) = 16 Then
                ' The root here is the form's ExtraID, not tPanel.RecordRoot. DateOpen is compared
                ' as yyyyMMdd text with BETWEEN, so both boundary days are included, and text
                ' order matches date order.
                Dim tRoot As Long = tForm.ExtraID
                '' Vizsgálati adatlapok keresése
                Dim oTbl As DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT RecordID, DateOpen FROM Kartonok WHERE Type='VizsgalatiLap' AND Root=" & tRoot.ToString & " AND DateOpen BETWEEN '" & frmVisszDti.ToString("yyyyMMdd") & "' AND '" & toVisszDti.ToString("yyyyMMdd") & "' ORDER BY DateOpen")
                ' A null result skips the whole section. An empty table still prints the heading
                ' and separator, with no entries.
                If oTbl IsNot Nothing Then
                    para = doc.addParagraph()
                    para.AddText(vonal, font, 8, RtfWriter.FontStyleFlag.Bold)

                    para = doc.addParagraph()
                    para.AddText("Vizsgálat összefoglalók:", font, 11, RtfWriter.FontStyleFlag.Bold)
                    Dim lapDti As String
                    For Each oRw As DataRow In oTbl.Rows
                        ' DateOpen must be yyyyMMdd text of at least 8 characters. The substrings
                        ' at 0, 4 and 6 rebuild it as yyyy.MM.dd for the underlined heading.
                        lapDti = DirectCast(oRw(1), String)
                        para = doc.addParagraph()
                        para.AddText(lapDti.Substring(0, 4) & "." & lapDti.Substring(4, 2) & "." & lapDti.Substring(6, 2), font, 11, RtfWriter.FontStyleFlag.Underline)
                        ' Each examination sheet's content is written straight into doc under its
                        ' date heading, followed by a separator.
                        VizsgalatiLap.CreateVizsgLapContent(tRoot, DirectCast(oRw(0), Long), Nothing, doc, "Courier New", 11)
                        para = doc.addParagraph()
                        para.AddText(vonal, font, 8, RtfWriter.FontStyleFlag.Bold)
                    Next

                    oTbl.Clear()
                    oTbl.Dispose()
                End If

            End If

            '' Megjelenítés
            Dim tFN As String = System.IO.Path.Combine(System.IO.Path.GetTempPath, System.IO.Path.GetRandomFileName & ".rtf")
            ' The random file name in the temp folder keeps repeated prints from overwriting each
            ' other. The file is saved before OpenFileExt hands it to the external viewer.
            doc.save(tFN)

            ' The cursor goes back to the arrow before the external viewer is launched.
            Cursor.Current = Cursors.Arrow
            NucleusApplication.OpenFileExt(tFN)

        End If

    End Sub

#End Region

End Class
