' Builds a printed fitness opinion, charts one measurement over time, and runs bulk corrections on
' stored records. PrintAlkVelemeny has two paths. It fills and locks an RTF template when
' commonBinVersion is set and the configured template file exists. Otherwise it composes RTF text
' into a report form's "Szöveg" box. ShowChart reads every matching XML record for a root, pulls
' the attribute named after the clicked control, and shows a popup chart. AdminKorrekciok lets the
' user pick one of three correction routines; each confirms with a Yes/No box and shows a wait
' cursor around its loop.
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedReports
Imports System.IO
Imports telroZo.Nucleus.Common

Imports telroZo.Common.nedForms.Controls

Partial Public Class NucleusCO

    ''' <summary>
    ''' Returns either the filled RTF document or the report form, and returns Nothing when the
    ''' ALK_VELEMENY panel is missing, the template fails to load, or NewReport gives nothing.
    ''' </summary>
    Private Function PrintAlkVelemeny(tForm As nedForm) As Object
        ' ELL_TIP is read from BETEGFORGNAPLO before oPanel is reassigned. It later feeds a
        ' template cell on one path and the "Soron" title check on the other.
        Dim oPanel As nedFormPanel = tForm.FindPanel("BETEGFORGNAPLO")
        Dim ElloTipus As String = oPanel.GetControlValue("ELL_TIP")

        oPanel = tForm.FindPanel("ALK_VELEMENY")
        If oPanel Is Nothing Then Return Nothing

        ' The template path is taken only when commonBinVersion is non-empty and the configured
        ' file exists; otherwise control falls through to the report-form path at the end of this
        ' If.
        Dim TemplateFile As String = NucleusApp.DBConn.GetConfig("AlkVelTemplate")
        If commonBinVersion <> String.Empty AndAlso File.Exists(TemplateFile) Then
            Dim CallBackHandler As EventHandler = AddressOf CallBack
            Dim RtfDoc As New RTFDocument(NucleusApp.GUI.DPIScale, False, False, CallBackHandler)
            ' A document that did not load is disposed and Nothing is returned; there is no
            ' fallback to the report form in that case.
            If Not RtfDoc.Loaded Then
                RtfDoc.Dispose()
                Return Nothing
            End If

            ' The document is registered, shown and configured before filling. Redraw stays locked
            ' from here until ReleaseRedraw, so the user does not see the cells change one by one.
            NucleusApp.FormMgr.Add(RtfDoc)
            RtfDoc.DocName = "rtfAlk"
            RtfDoc.RootID = tForm.ExtraID
            RtfDoc.Show()
            RtfDoc.HideSaveButton = True
            RtfDoc.HideMenu = True
            RtfDoc.LockRedraw(True)
            RtfDoc.LoadTemplate(New StreamReader(TemplateFile), False)
            ' CollectFormData is given the document's panel, text fields and IDs. Its result is
            ' cast to a string array, and it is used below only when not Nothing.
            Dim FormData As String() = CType(Program.CO.CollectFormData(RtfDoc.GetReportPanel(), RtfDoc.GetTextFields(), RtfDoc.Title, RtfDoc.RecordID, RtfDoc.RootID, RtfDoc.ParentID), String())
            Dim oListView As nedListView = CType(oPanel.GetControl("ALK_KORL", False), nedListView)
            Dim VizsgTipus As String = oPanel.GetControlValue("VIZSG_TIPUS")
            Dim Korlatozas As String
            ' Restriction text is the ALK_KORL list rows, each formatted as "{1} /{2}/" and joined
            ' by CRLF. It becomes the fixed "Korlátozás nélkül" when the list control is missing
            ' or has no rows.
            If oListView IsNot Nothing AndAlso Not oListView.IsEmpty Then
                Korlatozas = oPanel.GetListViewContentFormatted("ALK_KORL", "{1} /{2}/", vbCrLf)
            Else
                Korlatozas = "Korlátozás nélkül"
            End If

            If FormData IsNot Nothing Then
                ' Extra field values, in order: BEOSZTAS, NEXTDATE, the title-cased exam type plus
                ' a fixed suffix, a word chosen by the type, and the raw type. For example,
                ' "szakmai" gives "Szakmai orvosi alkalmassági vélemény" and "szakmában"; any
                ' other type gives "munkakörben".
                RtfDoc.PopulateTextFields(FormData, New String() {oPanel.GetControlValue("BEOSZTAS"), oPanel.GetControlValue("NEXTDATE"), Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(VizsgTipus) & " orvosi alkalmassági vélemény", CStr(IIf(VizsgTipus = "szakmai", "szakmában", "munkakörben")), VizsgTipus})
            End If
            RtfDoc.AddCellText(1, 2, 5, ElloTipus)
            RtfDoc.AddCellText(1, 10, 1, Korlatozas)

            ' The ALK_VEL verdict picks which template cell is bolded and underlined. "NEM
            ' ALKALMAS" and every other value also get the extra empty AddCellText call at row 14.
            Select Case oPanel.GetControlValue("ALK_VEL")
                Case "ALKALMAS"
                    RtfDoc.FormatCellText(1, 7, 1, RTFDocument.FontStyle.Bold Or RTFDocument.FontStyle.Underline)
                Case "NEM ALKALMAS"
                    RtfDoc.FormatCellText(1, 7, 8, RTFDocument.FontStyle.Bold Or RTFDocument.FontStyle.Underline)
                    RtfDoc.AddCellText(1, 14, 2, "", False, True)
                Case Else
                    RtfDoc.FormatCellText(1, 7, 5, RTFDocument.FontStyle.Bold Or RTFDocument.FontStyle.Underline)
                    RtfDoc.AddCellText(1, 14, 2, "", False, True)
                    Dim NextDate As DateTime
                    ' The cell value is whole weeks until NEXTDATE, floored by Int. 45 days ahead
                    ' gives 45/7 = 6.43, so "6"; 3 days in the past gives -0.43, so "-1". An
                    ' unparseable date leaves the cell untouched.
                    If DateTime.TryParse(oPanel.GetControlValue("NEXTDATE"), NextDate) Then
                        RtfDoc.AddCellText(1, 11, 7, Int(DateDiff(DateInterval.Day, Today, NextDate) / 7).ToString(), False, True)
                    End If
            End Select

            ' Protection is set only after all cells are written, then redraw is released and the
            ' document itself is the result.
            RtfDoc.SetProtection(RTFDocument.Protection.Locked)
            RtfDoc.ReleaseRedraw()
            Return RtfDoc
        End If

        ' The fallback title joins VIZSG_FOK and VIZSG_TIPUS.
        Dim ReportTitle As String = String.Format("{0} {1} orvosi alkalmassági vélemény", oPanel.GetControlValue("VIZSG_FOK"), oPanel.GetControlValue("VIZSG_TIPUS"))
        ' With the PrintALKTIP option on and an ELL_TIP starting with "Soron" (case-sensitive),
        ' the title drops VIZSG_TIPUS and uses the fixed "soron kívüli" wording.
        If NucleusApp.GlobalOptions.PrintALKTIP AndAlso ElloTipus.StartsWith("Soron") Then
            ReportTitle = String.Format("{0} soron kívüli orvosi alkalmassági vélemény", oPanel.GetControlValue("VIZSG_FOK"))
        End If

        Dim ReportForm As nedReportForm = NewReport(tForm, "Alklap", 1, True, ReportTitle)

        ' The employer name is the RecordKey of the data row linked to this root's "Törzskarton…"
        ' card. It is queried before the ReportForm check, so it runs even when no report form is
        ' produced.
        Dim MunkahelyNev As String = CStr(NucleusApp.DBConn.RunScalarQry("SELECT D.RecordKey FROM Kartonok K INNER JOIN Data D ON K.ExtraID=D.ID AND K.Type Like 'Törzskarton%' WHERE K.Root=" & CType(oPanel.FindForm, nedForm).ExtraID))

        If ReportForm Is Nothing Then Return Nothing

        ' The RTF is composed in memory on A4 portrait and is written into the report's "Szöveg"
        ' box only at the end.
        Dim Doc As New RtfWriter.RtfDocument(RtfWriter.PaperSize.A4, RtfWriter.PaperOrientation.Portrait, RtfWriter.Lcid.HUN)
        Dim tBox As RichTextBox = CType(ReportForm.GetReportElement("Szöveg"), RichTextBox)

        ' A dolgozó neve
        Dim oPara As RtfWriter.RtfParagraph = Doc.addParagraph()
        ' The header lines use Arial 10. Everything from the statement onward uses Times New
        ' Roman.
        Dim oFont As RtfWriter.FontDescriptor = Doc.createFont("Arial")
        oPara.AddText("Munkáltató neve: ", oFont, 10)
        oPara.AddText(MunkahelyNev & vbCrLf, oFont, 10, RtfWriter.FontStyleFlag.Bold)
        ' The DolgMunkh record key line appears only when the PrintMvallID option is on.
        If NucleusApp.GlobalOptions.PrintMvallID Then
            Dim UserID As String = NucleusApp.DBConn.GetRecordKey(tForm.ExtraID, "DolgMunkh")
            oPara.AddText("A dolgozó törzsszáma: ", oFont, 10)
            oPara.AddText(UserID & vbCrLf, oFont, 10, RtfWriter.FontStyleFlag.Bold)
        End If

        ' Nyilatkozat
        oFont = Doc.createFont("Times New Roman")
        oPara = Doc.addParagraph()
        oPara.AddText(String.Format("A vizsgálat eredménye alapján, a fent nevezett munkavállaló, ""{0}"" munkakörben{1}", oPanel.GetControlValue("BEOSZTAS"), vbCrLf), oFont, 11, RtfWriter.FontStyleFlag.Bold)

        ' A vélemény
        oPara = Doc.addParagraph()
        oPara.Alignment = RtfWriter.Align.Centre
        ' The verdict is printed as its raw ALK_VEL value, centred, at 12pt bold.
        oPara.AddText(String.Format("{0}{1}", oPanel.GetControlValue("ALK_VEL"), vbCrLf), oFont, 12, RtfWriter.FontStyleFlag.Bold)

        oPara = Doc.addParagraph()
        oPara.Alignment = RtfWriter.Align.Justify
        ' "NEM ALKALMAS" prints only the reason. Every other verdict prints the restriction list
        ' (same formatting and fallback as the template path), then INDOK, then the next exam
        ' date.
        If oPanel.GetControlValue("ALK_VEL") = "NEM ALKALMAS" Then
            ' Alkalmatlanság indoka
            oPara.AddText("Az alkalmatlanság indoka:" & vbCrLf, oFont, 11, RtfWriter.FontStyleFlag.Bold)
            oPara.AddText(String.Format("{0}{1}", oPanel.GetControlValue("INDOK"), vbCrLf & vbCrLf), oFont, 12)
        Else
            ' Korlátozás és a vizsgálatok ideje
            oPara.AddText("Nevezett munkaköri alkalmazását érintő korlátozások:" & vbCrLf, oFont, 11, RtfWriter.FontStyleFlag.Bold)
            Dim oListView As nedListView = CType(oPanel.GetControl("ALK_KORL", False), nedListView)
            If oListView IsNot Nothing AndAlso Not oListView.IsEmpty Then
                oPara.AddText(oPanel.GetListViewContentFormatted("ALK_KORL", "{1} /{2}/", vbCrLf))
            Else
                oPara.AddText("Korlátozás nélkül" & vbCrLf)
            End If
            oPara.AddText(vbCrLf & oPanel.GetControlValue("INDOK") & vbCrLf & vbCrLf, oFont, 12)
            oPara.AddText("A legközelebbi vizsgálat ideje: ", oFont, 11, RtfWriter.FontStyleFlag.Bold)
            oPara.AddText(String.Format("{0}{1}", oPanel.GetControlValue("NEXTDATE"), vbCrLf & vbCrLf))
        End If

        oPara.AddText("Kelt: ", oFont, 11, RtfWriter.FontStyleFlag.Bold)
        ' The date comes from the form caption: it takes the last 16 characters and keeps their
        ' first 10. A caption ending in "yyyy.MM.dd HH:mm" therefore yields the date part. The
        ' place comes from SzolgaltatoAdatok.Telepules.
        oPara.AddText(String.Format("{0}, {1}{2}", NucleusApp.SzolgaltatoAdatok.Telepules, Right(tForm.Text, 16).Substring(0, 10), vbCrLf & vbCrLf))

        ' Tabs position the stamp mark and dotted signature line: six tabs, "P.H.", two more tabs,
        ' then the dots. The next line uses nine tabs so its caption sits under the dots.
        oPara.AddText(String.Format("{0}{1}{2}{3}{4}{5}P.H.{6}{7}..................................................................{8}",
                                    vbTab, vbTab, vbTab, vbTab, vbTab, vbTab, vbTab, vbTab, vbCrLf))
        oPara.AddText(String.Format("{0}{1}{2}{3}{4}{5}{6}{7}{8}a véleményező orvos aláírása",
                                    vbTab, vbTab, vbTab, vbTab, vbTab, vbTab, vbTab, vbTab, vbTab))


        ' Ha van...
        If tBox IsNot Nothing Then
            ' If the report has no "Szöveg" element, the rendered text is dropped but the report
            ' form is still returned.
            tBox.Rtf = Doc.render()
        End If

        Return ReportForm

    End Function

    ''' <summary>
    ''' Charts one field across all records of the panel's record type under this root's exam and
    ''' fitness cards. Records are in creation order, so bars run oldest to newest.
    ''' </summary>
    Private Sub ShowChart(Root As Long, tPanel As nedFormPanel, Target As Control)
        Dim RecType As String = tPanel.RecordType
        Dim RecID As Long = tPanel.RecordID
        Dim FieldID As String = Target.Name

        ' "Alapstat" panels store their values in "Vizsgalat" records, so the query uses that
        ' type.
        If RecType = "Alapstat" Then RecType = "Vizsgalat"

        Dim SQLQry As String = _
"SELECT D1.XML, D1.Created FROM Kartonok K " & _
"INNER JOIN Data D1 ON K.RecordID=D1.Root AND D1.RecordType='" & Replace(RecType, "'", "''") & "' " & _
"WHERE K.ROOT=" & Root & " AND K.Type in ('VizsgalatiLap','Alkalmassagi') ORDER BY D1.Created"

        Dim ValueTable As DataTable = NucleusApp.DBConn.RunSqlToTable(SQLQry)

        If ValueTable Is Nothing Then Exit Sub

        ' Arrays are sized to the row count. Column 0 of Values holds the plotted value; column 1
        ' is filled only for VERNYOMAS, with the second pressure number. Other fields leave it 0.
        Dim Labels(ValueTable.Rows.Count - 1) As String
        Dim Values(ValueTable.Rows.Count - 1, 1) As Double
        Dim ValueStrings As String
        Dim ChartTitle As String
        Dim ChartUnit As String
        ' Fields not listed here still chart, but with an empty title and unit.
        Select Case Target.Name
            Case "MAGASSAG"
                ChartTitle = "Magasság változása"
                ChartUnit = "cm"
            Case "TESTSULY"
                ChartTitle = "Testsúly változása"
                ChartUnit = "kg"
            Case "BMI"
                ChartTitle = "Testtömegindex változása"
                ChartUnit = "BMI"
            Case "PULZUS"
                ChartTitle = "Nyugalmi pulzusszám alakulása"
                ChartUnit = " / min"
            Case "VERNYOMAS"
                ChartTitle = "Nyugalmi vérnyomás alakulása"
                ChartUnit = "Hgmm"
            Case Else
                ChartTitle = ""
                ChartUnit = ""
        End Select

        For RowCount As Integer = 0 To ValueTable.Rows.Count - 1
            ' Each bar is labelled with its record's creation date as yyyy.MM.dd.
            Labels(RowCount) = Format(ValueTable.Rows(RowCount).Item("Created"), "yyyy.MM.dd")
            ValueStrings = XmlFunctions.GetXMLAttribute(CStr(ValueTable.Rows(RowCount).Item("XML")), FieldID)

            If Not String.IsNullOrEmpty(ValueStrings) Then
                Select Case Target.Name
                    Case "MAGASSAG", "TESTSULY"
                        ' The stored value carries a unit suffix, which is cut off: 3 characters
                        ' for height and weight ("180 cm" becomes "180"), 4 for pulse and
                        ' pressure.
                        ValueStrings = ValueStrings.Substring(0, ValueStrings.Length - 3)
                    Case "PULZUS", "VERNYOMAS"
                        ValueStrings = ValueStrings.Substring(0, ValueStrings.Length - 4)
                End Select
            End If

            If Target.Name = "VERNYOMAS" Then
                ' Pressure is read as two three-digit numbers at positions 0 and 4 with one
                ' separator between them. "120/080" gives column 0 = 80 and column 1 = 120.
                ' Shorter or non-numeric text plots as 0.
                If ValueStrings.Length > 6 AndAlso IsNumeric(ValueStrings.Substring(0, 3)) AndAlso IsNumeric(ValueStrings.Substring(4, 3)) Then
                    Values(RowCount, 0) = CDbl(ValueStrings.Substring(4, 3))
                    ' Readings above 300 are treated as invalid and plotted as 0. An invalid
                    ' number at position 4 zeroes both columns.
                    If Values(RowCount, 0) > 300 Then
                        Values(RowCount, 0) = 0
                        Values(RowCount, 1) = 0
                    Else
                        Values(RowCount, 1) = CDbl(ValueStrings.Substring(0, 3))
                        If Values(RowCount, 1) > 300 Then Values(RowCount, 1) = 0
                    End If
                Else
                    Values(RowCount, 0) = 0
                    Values(RowCount, 1) = 0
                End If
            Else
                ' Non-numeric values, including empty ones, plot as 0 rather than being skipped,
                ' so every record keeps its label.
                If IsNumeric(ValueStrings) Then
                    Values(RowCount, 0) = CDbl(ValueStrings)
                Else
                    Values(RowCount, 0) = 0
                End If
            End If
        Next

        Dim ReportChart As nedChart
        ' Blood pressure uses the vertical bar mode; all other fields use horizontal bars.
        If Target.Name = "VERNYOMAS" Then
            ReportChart = New nedChart(ChartMode.Bar, ChartTitle, ChartUnit, Labels, Values)
        Else
            ReportChart = New nedChart(ChartMode.HorizontalBar, ChartTitle, ChartUnit, Labels, Values)
        End If

        telroZo.Nucleus.NucleusApplication.ShowPopup(ReportChart, Target)

    End Sub

    ''' <summary>
    ''' Only unlocks the two name inputs on SZEMADAT for editing; nothing is saved here, so changes
    ''' persist only through the form's normal save.
    ''' </summary>
    Private Sub TorzsAdatJav(oForm As nedForm)
        Dim oPanel As nedFormPanel = oForm.FindPanel("SZEMADAT")

        TryCast(oPanel.GetControl("CSALADI_NEV", False), nedTextInput).ReadOnly = False
        TryCast(oPanel.GetControl("KERESZTNEV", False), nedTextInput).ReadOnly = False

        MsgBox("A személyes adatok módosítása engedélyezve!", MsgBoxStyle.Information, "Hibás törzsadatok javítása")

    End Sub

    ''' <summary>
    ''' Walks every Beosztas record. The FEOR attribute gates each record, but the lookup key into
    ''' _FEOR_UPDT is the _FEOR value. A match rewrites FEOR as "code - name" and _FEOR as that
    ''' code's first 4 characters, then saves by ID.
    ''' </summary>
    Friend Sub FEORUpdate()
        ' Beosztások vizsgálata az X_FEOR_Update alapján
        Dim DbTable As DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT ID,XML FROM Data WHERE RecordType='Beosztas'")

        If DbTable Is Nothing Then Exit Sub

        For Each DbRow As DataRow In DbTable.Rows
            Dim XData As DataModel.DataXml = New DataModel.DataXml(DbRow.Item("XML").ToString)

            If XData.ContainsAttribute("FEOR") Then
                Dim NewFeor As String = CStr(NucleusApp.DBConn.RunScalarQry(String.Format("SELECT FEOR_KOD+' - '+FEOR_NEV FROM FEOR F INNER JOIN _FEOR_UPDT U ON F.FEOR_KOD=U.FEOR_08 AND U.FEOR_93='{0}'", Replace(CStr(XData.Item("_FEOR")), "'", "''"))))
                ' Records without a mapping row are left unchanged. For example, a match with code
                ' "1234" and name "X" stores FEOR "1234 - X" and _FEOR "1234".
                If Not String.IsNullOrEmpty(NewFeor) Then
                    XData.Item("FEOR") = NewFeor
                    XData.Item("_FEOR") = NewFeor.Substring(0, 4)
                    DataModel.Data.Update(CLng(DbRow.Item("ID")), XData.XML)
                End If
            End If

        Next

        DbTable.Clear()
        DbTable.Dispose()

    End Sub

    Private Sub SaveReportCopy(ReportForm As nedReportForm)

        ' Regi típusú dokumentumok másolása
        ' Ebben a formában ezeket már csak vizsgálati lapon lehet létrehozni...
        Dim ReportStatus As Object = NucleusApp.DBConn.RunScalarQry("SELECT Status FROM Resources WHERE ResourceType='nedReport' AND ResourceName='" & Replace(ReportForm.ReportName, "'", "''") & "' AND Version=" & ReportForm.ReportVersion.ToString)
        ' Report definitions with Status 1 may be copied only when a new parent is set; otherwise
        ' the user is warned and nothing is saved.
        If ReportStatus IsNot Nothing AndAlso DirectCast(ReportStatus, Integer) = 1 AndAlso ReportForm.NewParentID = 0 Then
            MsgBox("Ilyen típusú dokumentumot csak vizsgálati lapon másolhat!", MsgBoxStyle.Exclamation, "Dokumentum másolat készítése")
            Exit Sub
        End If
        If MsgBox("Biztos, hogy létre akarja hozni ennek a dokumentumnak a másolatát?", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
            ' The copy is re-parented to NewParentID and its RecordID is cleared before
            ' SaveReport, so it does not keep the original record's ID.
            ReportForm.ParentID = ReportForm.NewParentID
            ReportForm.RecordID = 0
            SaveReport(ReportForm)
        End If

    End Sub

    Friend Sub AdminKorrekciok()

        Dim oDlg As ValasztasDlg = New ValasztasDlg
        ' The dialog result is the 1-based position of the chosen option; any other value, such as
        ' a closed dialog, falls through the Select and does nothing.
        Dim FuncChoice As Integer = oDlg.ShowDialog("Korrekciós lehetőségek", NucleusApp.GUI.DPIScale, "TAJ szám bekötések javítása konvertálás után", "Oltások importálása külső táblából", "Alkalmassági lejáratok frissítése")
        oDlg.Dispose()

        Select Case FuncChoice
            Case 1      ' TAJ elválasztások javítása
                CorrTAJAssign()
            Case 2      ' Oltások importálása
                ImportOltasok()
            Case 3      ' Alkalmassági stb. idők frissítése
                CorrAlkLejar()
        End Select

    End Sub

    Private Sub ImportOltasok()
        Dim ImportTable As DataTable
        Dim OltasId As Long
        Dim OltasXML As String
        Dim FirstRecord As Boolean
        Dim OltasTable As DataTable

        If MsgBox("Biztos, hogy futattja az oltások importálását?", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.No Then Exit Sub

        ' Rows are ordered by root then date, so each person's vaccinations are appended in date
        ' order.
        ImportTable = NucleusApp.DBConn.RunSqlToTable("SELECT T.Root,O.* FROM _Oltasok O INNER JOIN TAJ T ON O.TAJ=T.TAJ ORDER BY T.root, O.datum")
        Cursor.Current = Cursors.WaitCursor

        If ImportTable IsNot Nothing Then
            For Each RowToImport As DataRow In ImportTable.Rows
                ' Oltásrekord beszerzése
                OltasId = CLng(NucleusApp.DBConn.RunScalarQry("SELECT ID FROM Data WHERE Root=" & CStr(RowToImport.Item("Root")) & " AND RecordType='Oltasok' AND Parent=0"))
                OltasXML = NucleusApp.DBConn.GetDataXML("ID=" & OltasId)
                ' Empty XML means the person has no list yet. A four-column table is created and
                ' the record is inserted later rather than updated.
                If String.IsNullOrEmpty(OltasXML) Then
                    OltasTable = New DataTable
                    OltasTable.Columns.Add("DATUM", GetType(String))
                    OltasTable.Columns.Add("Oltóanyag", GetType(String))
                    OltasTable.Columns.Add("OLT_A_SZ", GetType(String))
                    OltasTable.Columns.Add("Megjegyzés", GetType(String))
                    FirstRecord = True
                Else
                    OltasTable = XmlFunctions.GetXMLAllListItems(OltasXML, "OLTASOK")
                    FirstRecord = False
                End If

                ' A stored list that parses to no columns gets the same four-column schema.
                ' FirstRecord stays False, so the existing record is updated.
                If OltasTable.Columns.Count = 0 Then
                    OltasTable.Dispose()
                    OltasTable = New DataTable
                    OltasTable.Columns.Add("DATUM", GetType(String))
                    OltasTable.Columns.Add("Oltóanyag", GetType(String))
                    OltasTable.Columns.Add("OLT_A_SZ", GetType(String))
                    OltasTable.Columns.Add("Megjegyzés", GetType(String))

                End If

                OltasTable.Rows.Add(New Object() {RowToImport.Item("DATUM"), RowToImport.Item("VAKCINA"), RowToImport.Item("GYSZ"), RowToImport.Item("MEGJ")})

                ' OK, OltasTable az aktuális oltásokat tartalmazza, importálva hozzáírva az új tétellel
                OltasXML = XmlFunctions.CreateXMLListFromDataTable(OltasTable, "OLTASOK")

                If FirstRecord Then
                    NucleusApp.DBConn.RunSqlAddRecord("Oltasok", 1, "Oltások", CLng(RowToImport.Item("Root")), 0, OltasXML)
                Else
                    NucleusApp.DBConn.RunSqlUpdtRecord(OltasId, "Oltasok", 1, "Oltások", CLng(RowToImport.Item("Root")), 0, OltasXML)
                End If
                OltasTable.Clear()
                OltasTable.Dispose()

            Next
            ImportTable.Clear()
            ImportTable.Dispose()
        End If

        Cursor.Current = Cursors.Arrow

    End Sub

    Private Sub CorrTAJAssign()

        If MsgBox("Biztos, hogy le akarja futtatni a TAJ összerendelések javítását?", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.No Then Exit Sub

        Dim TajTable As DataTable
        Dim ActTaj As String
        Dim KartonRoot As Long
        Dim DbTAJIsStored As Object

        Cursor.Current = Cursors.WaitCursor
        ' Selects active base cards whose root has no TAJ row, together with their SzemAdatok XML.
        TajTable = NucleusApp.DBConn.RunSqlToTable("SELECT K.ROOT, D.XML FROM Kartonok K INNER JOIN Data D ON K.Root = D.Root AND D.RecordType='SzemAdatok' AND K.Type LIKE 'Törzskart%' AND K.Status=1 AND K.ROOT NOT IN (SELECT ROOT FROM TAJ)")

        If TajTable IsNot Nothing Then
            For Each TajRow As DataRow In TajTable.Rows
                KartonRoot = CType(TajRow.Item("Root"), Long)

                ' Beállított TAJ szám a szerepköri adatokból
                ActTaj = XmlFunctions.GetXMLAttribute(CStr(TajRow.Item("XML")), "TAJSZAM")

                ' Beállított TAJ szám az adatbázisból
                DbTAJIsStored = NucleusApp.DBConn.RunScalarQry("SELECT Root FROM TAJ WHERE TAJ = '" & Replace(ActTaj, "'", "''") & "'")
                ' An unknown TAJ number is inserted for this root. A known one has every TAJ row
                ' of its current root moved to this root, matched by root rather than by the
                ' number.
                If DbTAJIsStored Is Nothing Then
                    NucleusApp.DBConn.RunSqlCmd("INSERT INTO TAJ (TAJ, ROOT) VALUES('" & Replace(ActTaj, "'", "''") & "'," & KartonRoot.ToString & ")")
                Else
                    NucleusApp.DBConn.RunSqlCmd("UPDATE TAJ SET ROOT=" & KartonRoot.ToString & " WHERE ROOT=" & DbTAJIsStored.ToString)
                End If

            Next
            TajTable.Clear()
            TajTable.Dispose()
        End If
        Cursor.Current = Cursors.Arrow

        MsgBox("A TAJ összerendelések javítása befejeződött.", MsgBoxStyle.Information, "Korrekció")

    End Sub

    Private Sub CorrAlkLejar()
        Dim AlkTable As DataTable

        If MsgBox("Biztos, hogy le akarja futtatni az alkalmassági érvényeségi időpontok frissítését?", vbYesNo, "Kérdés") = vbNo Then Exit Sub

        Cursor.Current = Cursors.WaitCursor
        ' Per root, the subquery picks the latest DateOpen among "Alkalmassagi" cards. The joins
        ' then add that card's Alkvel XML and the ID of the root's Torzskart data record. Cards
        ' sharing that latest DateOpen each give a row.
        AlkTable = NucleusApp.DBConn.RunSqlToTable("SELECT K.Root, K.DateOpen, D1.XML, D2.ID FROM Kartonok K INNER JOIN (SELECT Root, MAX(DateOpen) LAST FROM Kartonok WHERE Type='Alkalmassagi' GROUP BY Root) T ON K.Root=T.Root AND K.DateOpen=T.LAST AND K.Type='Alkalmassagi' INNER JOIN Data D1 ON K.RecordID=D1.Root AND D1.RecordType='Alkvel' INNER JOIN Data D2 ON K.Root=D2.Root AND D2.RecordType='Torzskart'")
        If AlkTable IsNot Nothing Then
            Dim TKRecordID As Long, TVRoot As Long, AlkXML As String, LejarDate As String, AlkVel As String
            For Each AlkSor As DataRow In AlkTable.Rows
                TKRecordID = CLng(AlkSor.Item("ID"))
                TVRoot = CLng(AlkSor.Item("Root"))
                AlkXML = CStr(AlkSor.Item("XML"))
                LejarDate = XmlFunctions.GetXMLAttribute(AlkXML, "NEXTDATE")
                AlkVel = XmlFunctions.GetXMLAttribute(AlkXML, "ALK_VEL")
                ' Only "ALKALMAS" keeps NEXTDATE as the expiry. Any other verdict uses the card's
                ' DateOpen, reformatted from a leading yyyyMMdd to yyyy.MM.dd.
                If AlkVel <> "ALKALMAS" Then
                    LejarDate = CStr(AlkSor.Item("DateOpen"))
                    LejarDate = LejarDate.Substring(0, 4) & "." & LejarDate.Substring(4, 2) & "." & LejarDate.Substring(6, 2)
                End If
                ' Only values of at least 10 characters are cut to 10 and written; shorter
                ' values are skipped.
                If LejarDate.Length >= 10 Then
                    LejarDate = LejarDate.Substring(0, 10)
                    ' The Torzskart XML is replaced outright with three attributes: today as fill
                    ' date, the expiry, and the verdict. Any other attributes it held are lost.
                    AlkXML = "<?xml version=""1.0"" encoding=""utf-8""?>" & _
                        "<Record TORZSKART_KITOLT=""" & Today.ToString("yyyy.MM.dd") & """ TORZSKART_LEJAR=""" & LejarDate & _
                        """ ALK_STAT=""" & AlkVel & """ />"
                    ' The expiry also becomes the record key, and the root is passed for both
                    ' parent and root.
                    NucleusApp.DBConn.RunSqlUpdtRecord(TKRecordID, "Torzskart", 1, LejarDate, TVRoot, TVRoot, AlkXML)
                    ' A calendar event is added or updated at the expiry date, titled with the
                    ' person's SzemAdatok record key plus a fixed suffix and tied to the Torzskart
                    ' record ID.
                    PraxisCalendar.AddOrUpdateCalendarEvent(CDate(LejarDate), CStr(NucleusApp.DBConn.RunScalarQry("SELECT RecordKey From Data WHERE RecordType='SzemAdatok' AND Root=" & TVRoot) & ", Törzskarton lejár."), "K", TKRecordID, TVRoot, 0, False, True)
                End If
            Next
            AlkTable.Clear()
            AlkTable.Dispose()
        End If
        Cursor.Current = Cursors.Arrow

        MsgBox("Az alkalmassági érvényességek frissítése befejeződött.", MsgBoxStyle.Information, "Korrekció")

    End Sub

End Class
