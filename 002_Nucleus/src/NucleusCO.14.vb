' Builds three printouts from an open patient form: a two-page record card, an examination sheet
' and an occupational fitness examination sheet. The first two follow one pattern: open a report
' window from a named layout, build an RtfDocument paragraph by paragraph from panel values read
' with FindPanel and GetControlValue, then render it once into a RichTextBox element of the
' report. The third loads an RTF template from an embedded resource into a RTFDocument window and
' fills it cell by cell through AddCellText. Each method returns silently when its report window
' cannot be created or loaded.
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.SuperGrid
Imports telroZo.Common.nedForms.nedExpressionParser
Imports telroZo.Nucleus.Common.DataModel

Partial Public Class NucleusCO

#Region "Nyomtatmanyok"
  '=================================================================================================
  ' Törzskarton laptól
  '=================================================================================================
  Private Sub PrintTorzsKart(ByVal tForm As telroZo.Common.nedForms.nedForm, ByVal Ambulans As Boolean)
    Dim tReport As telroZo.Common.nedReports.nedReportForm
    Dim RTF As telroZo.Common.nedReports.RtfWriter.RtfDocument
    Dim tPar As telroZo.Common.nedReports.RtfWriter.RtfParagraph
    Dim Font As telroZo.Common.nedReports.RtfWriter.FontDescriptor
    Dim tPanel As telroZo.Common.nedForms.nedFormPanel
    ' Dashed line, printed bold at size 8 as a separator between sections.
    Dim tStrHeader As String = "- - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - -"
    Dim st As String
    Dim HelyList As RichTextBox

    ' Opens the report from the "2EmptyPages" layout; page one is filled from the RtfDocument
    ' below, page two by direct RTF insertion into the TEXT2 element.
    tReport = NewReport(tForm, "2EmptyPages", 1, True, "Törzskarton")
    If tReport Is Nothing Then Exit Sub

    ' The document is built with the HUHU locale id, so the rendered RTF carries that language
    ' setting.
    RTF = New telroZo.Common.nedReports.RtfWriter.RtfDocument(, , telroZo.Common.nedReports.RtfWriter.Lcid.HUHU)
    ' The element may be missing or not a RichTextBox; render output is written to it only when it
    ' is not Nothing.
    HelyList = CType(tReport.GetReportElement("TEXT1"), RichTextBox)
    tReport.HideSaveButton(True)

    Font = RTF.createFont("Times New Roman")

    If Not Ambulans Then
      tPanel = tForm.FindPanel("REGISZTER")
      tPar = RTF.addParagraph()
      tPar.AddText("Regiszterszám: ", Font, 11, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)
      tPar.AddText(tPanel.GetControlValue("REGISZTERSZAM"))
      ' Seven tabs push the second label onto the right side of the same line as the register
      ' number.
      tPar.AddText(vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "Törzskarton kit. idő: ", Font, 11, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)
      tPar.AddText(vbTab & tForm.GetControlValue("TORZSKARTON", "TORZSKART_KITOLT"))
    End If
    ' When Ambulans is True, this is the first paragraph of the document, so tPar is always
    ' assigned before any later AddText call.
    tPar = RTF.addParagraph()
    tPar.AddText(tStrHeader, Font, 8, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)

    '----------
    tPar = RTF.addParagraph()
    tPanel = tForm.FindPanel("SZEMADAT")
    tPar.AddText("Név: ", Font, 11, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)
    ' The tab count after each label differs by label length so the values line up in one column:
    ' four tabs after the short "Név: " and only one after the long birthplace label.
    tPar.AddText(vbTab & vbTab & vbTab & vbTab & tPanel.GetControlValue("CSALADI_NEV") & " " & tPanel.GetControlValue("KERESZTNEV") & ControlChars.NewLine)
    tPar.AddText("Szül.kori név: ", Font, 11, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)
    tPar.AddText(vbTab & vbTab & vbTab & tPanel.GetControlValue("SZULKORI_NEV") & ControlChars.NewLine)
    tPar.AddText("Anyja neve: ", Font, 11, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)
    tPar.AddText(vbTab & vbTab & vbTab & tPanel.GetControlValue("ANYJA_NEVE") & ControlChars.NewLine)
    tPar.AddText("Születési helye és ideje: ", Font, 11, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)
    tPar.AddText(vbTab & tPanel.GetControlValue("SZUL_HELY") & ", " & tPanel.GetControlValue("SZUL_IDO") & ControlChars.NewLine)
    tPar.AddText("Állampolgársága: ", Font, 11, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)
    tPar.AddText(vbTab & vbTab & tPanel.GetControlValue("ALLAMPOLGARSAG") & ControlChars.NewLine)
    If Ambulans Then
      st = tPanel.GetControlValue("TAJSZAM")
      ' An exact "000 000 000" value is left off the ambulatory card; any other text, including an
      ' empty string, is printed.
      If st <> "000 000 000" Then
        tPar.AddText("Magyar TAJ azonosító: ", Font, 11, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)
        tPar.AddText(vbTab & st & ControlChars.NewLine)
      End If
      st = tPanel.GetControlValue("SZEM_AZON")
      ' The identifier line prints the SZEM_AZON value followed by ": " and the AZON_SZ value, for
      ' example "st: AZON_SZ" with both filled in.
      If st <> "" Then
        tPar.AddText("Személyi azonosító: ", Font, 11, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)
        tPar.AddText(vbTab & st & ": " & tPanel.GetControlValue("AZON_SZ"))
      End If
    Else
      tPar.AddText("Magyar TAJ azonosító: ", Font, 11, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)
      tPar.AddText(vbTab & tPanel.GetControlValue("TAJSZAM"))
    End If

    '----------
    tPar = RTF.addParagraph()
    tPar.AddText(tStrHeader, Font, 8, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)

    tPar = RTF.addParagraph()
    tPanel = tForm.FindPanel("ALL_CIM")
    tPar.AddText("Állandó lakóhely: ", Font, 11, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)
    ' Each address prints as "IR_SZAM HELYSEG, CIMSOR1" on one line, with CIMSOR2 on the next line
    ' after two tabs. The same pattern is used for both the ALL_CIM and IDG_CIM panels.
    tPar.AddText(vbTab & tPanel.GetControlValue("IR_SZAM") & " " & tPanel.GetControlValue("HELYSEG") & ", " & tPanel.GetControlValue("CIMSOR1") & ControlChars.NewLine)
    tPar.AddText(vbTab & vbTab & tPanel.GetControlValue("CIMSOR2") & ControlChars.NewLine)
    tPanel = tForm.FindPanel("IDG_CIM")
    tPar.AddText("Ideiglenes lakóhely: ", Font, 11, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)
    tPar.AddText(vbTab & tPanel.GetControlValue("IR_SZAM") & " " & tPanel.GetControlValue("HELYSEG") & ", " & tPanel.GetControlValue("CIMSOR1") & ControlChars.NewLine)
    tPar.AddText(vbTab & vbTab & tPanel.GetControlValue("CIMSOR2"))

    '----------
    tPar = RTF.addParagraph()
    tPar.AddText(tStrHeader, Font, 8, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)

    tPar = RTF.addParagraph()
    tPanel = tForm.FindPanel("DOLGMUNKAHELY")
    tPar.AddText("Munkahely neve: ", Font, 11, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)
    tPar.AddText(vbTab & vbTab & vbTab & tPanel.GetControlValue("MUNKALTATO") & ControlChars.NewLine)
    tPar.AddText("Részleg / műszak / költséghely: ", Font, 11, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)
    ' Four values from the DOLGMUNKAHELY panel are joined by " / " in the order DIVIZIO,
    ' MUNKAHELY, MUSZAK, KOLTSEGHELY.
    tPar.AddText(vbTab & tPanel.GetControlValue("DIVIZIO") & " / " & tPanel.GetControlValue("MUNKAHELY") & " / " & tPanel.GetControlValue("MUSZAK") & " / " & tPanel.GetControlValue("KOLTSEGHELY") & ControlChars.NewLine)
    tPar.AddText("Dolgozói törzsszám: ", Font, 11, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)
    tPar.AddText(vbTab & tPanel.GetControlValue("TORZSSZAM") & ControlChars.NewLine)
    tPanel = tForm.FindPanel("BEOSZTAS")
    tPar.AddText("Beosztás: ", Font, 11, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)
    tPar.AddText(vbTab & vbTab & tPanel.GetControlValue("BEOSZTAS") & ControlChars.NewLine)
    tPar.AddText("FEOR: ", Font, 11, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)
    tPar.AddText(vbTab & vbTab & tPanel.GetControlValue("FEOR") & ControlChars.NewLine)
    tPar.AddText("Fogl. eü. osztály: ", Font, 11, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)
    tPar.AddText(vbTab & tPanel.GetControlValue("FOGL_E_OSZT"))
    st = tPanel.GetControlValue("JARV_KIEM")
    ' Only the exact string "True" adds the bold warning line; any other value, including a
    ' different casing, prints nothing.
    If st = "True" Then tPar.AddText(ControlChars.NewLine & "Járványügyi szempontból kiemelt munkakör!", Font, 11, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)

    '----------
    tPar = RTF.addParagraph()
    tPar.AddText(tStrHeader, Font, 8, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)

    tPar = RTF.addParagraph()
    tPar.AddText("Krónikus betegségek:" & ControlChars.NewLine, Font, 11, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)
    ' The chronic illness list uses the pattern "{1} - {0}" and puts one entry per line, while the
    ' two allergy lists below use "{0}" joined by ", " on a single line each.
    tPar.AddText(tForm.FindPanel("KRON_BETEGSEGEK").GetListViewContentFormatted("KRON_BETEGSEGEK", "{1} - {0}", ControlChars.NewLine))
    tPar.AddText(ControlChars.NewLine)
    tPar.AddText("Ismert allergiák:" & ControlChars.NewLine, Font, 11, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)
    tPar.AddText(tForm.FindPanel("ALLERGIAK").GetListViewContentFormatted("ALT_ALLERGIAK", "{0}", ", "))
    tPar.AddText(ControlChars.NewLine)
    tPar.AddText(tForm.FindPanel("ALLERGIAK").GetListViewContentFormatted("GYOGYSZ_ALLERGIAK", "{0}", ", "))
    tPar.AddText(ControlChars.NewLine & ControlChars.NewLine)
    tPar.AddText(tForm.GetControlValue("KORELOZMENYEK", "KORELOZMENYEK"))

    ' Rendering happens only once, after every paragraph has been added, and assigning Rtf
    ' replaces whatever the element held before.
    If Not HelyList Is Nothing Then HelyList.Rtf = RTF.render()

    '*** 2. oldal
    HelyList = CType(tReport.GetReportElement("TEXT2"), RichTextBox)
    If Not HelyList Is Nothing Then
      tPanel = tForm.FindPanel("SZEMADAT")
      ' The caret is moved to the end before each insertion, so the GetAlapstatuszRTF block comes
      ' first and the exposure list is appended after it rather than replacing it. FormatExpozList
      ' is called with True here because its result is inserted as RTF.
      HelyList.SelectionStart = HelyList.TextLength
      HelyList.SelectedRtf = GetAlapstatuszRTF(tPanel.RecordRoot)
      HelyList.SelectionStart = HelyList.TextLength
      HelyList.SelectedRtf = FormatExpozList(GetExpozicioList(tPanel.RecordRoot), True)
    End If

  End Sub

  '=================================================================================================
  ' Vizsgálati lapon (jelenlegi)
  '=================================================================================================
  Private Sub PrintVizsgLap(ByVal tForm As telroZo.Common.nedForms.nedForm)
    Dim tReport As telroZo.Common.nedReports.nedReportForm
    Dim RTF As telroZo.Common.nedReports.RtfWriter.RtfDocument
    Dim tPar As telroZo.Common.nedReports.RtfWriter.RtfParagraph
    Dim Font As telroZo.Common.nedReports.RtfWriter.FontDescriptor
    Dim tStr As String
    Dim tStrHeader As String = "- - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - -"
    Dim HelyList As RichTextBox

    ' Uses the "Vizsglap" layout; the whole document goes into the single "Szöveg" element.
    tReport = NewReport(tForm, "Vizsglap", 1, True, "Vizsgálati Lap")
    If tReport Is Nothing Then Exit Sub

    RTF = New telroZo.Common.nedReports.RtfWriter.RtfDocument(, , telroZo.Common.nedReports.RtfWriter.Lcid.HUHU)
    HelyList = CType(tReport.GetReportElement("Szöveg"), RichTextBox)
    tReport.HideSaveButton(True)

    '----------
    tPar = RTF.addParagraph()
    Font = RTF.createFont("Times New Roman")

    tPar.AddText("A vizsgálat ideje: ", Font, 11, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)
    ' The last 16 characters of the form caption are used as the examination time; a shorter
    ' caption is printed whole.
    tPar.AddText(Right(tForm.Text, 16) & vbNewLine)
    tPar.AddText("A vizsgálat helye: ", Font, 11, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)
    tPar.AddText(tForm.GetControlValue("BETEGFORGNAPLO", "ELL_HELY") & vbNewLine)
    tPar.AddText("Az ellátás típusa: ", Font, 11, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)
    tPar.AddText(tForm.GetControlValue("BETEGFORGNAPLO", "ELL_TIP"))

    '----------
    tPar = RTF.addParagraph()
    tPar.AddText(tStrHeader, Font, 8, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)

    tPar = RTF.addParagraph()
    tPar.AddText("Panaszok:" & vbNewLine, Font, 11, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)
    tPar.AddText(tForm.GetControlValue("PANASZOK", "PANASZOK"))
    tPar.AddText(vbNewLine & vbNewLine)
    tPar.AddText("Vizsgálatok:" & vbNewLine, Font, 11, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)
    tStr = tForm.GetControlValue("VIZSGALATOK", "VERNYOMAS")
    ' Each vital sign is added only when non-empty, all on one line with a four-space lead. For
    ' example, VERNYOMAS "120/80", an empty PULZUS and LAZ "37.2" give "    Vérnyomás: 120/80
    ' Láz: 37.2", followed by the newline.
    If Not String.IsNullOrEmpty(tStr) Then tPar.AddText("    Vérnyomás: " & tStr)
    tStr = tForm.GetControlValue("VIZSGALATOK", "PULZUS")
    If Not String.IsNullOrEmpty(tStr) Then tPar.AddText("    Pulzus: " & tStr)
    tStr = tForm.GetControlValue("VIZSGALATOK", "LAZ")
    If Not String.IsNullOrEmpty(tStr) Then tPar.AddText("    Láz: " & tStr)
    tPar.AddText(vbNewLine)
    tPar.AddText(tForm.GetControlValue("VIZSGALATOK", "VIZSGALATOK"))

    '----------
    tPar = RTF.addParagraph()
    tPar.AddText(tStrHeader, Font, 8, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)

    tPar = RTF.addParagraph()
    tPar.AddText("Orvosi vélemény:" & vbNewLine, Font, 11, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)
    ' Diagnoses are printed with the pattern "{2} - {1}" and medications with "{2} ({3}): {4}",
    ' one entry per line, each list followed by the free text from its panel.
    tPar.AddText(tForm.FindPanel("ORVOSIVELEMENY").GetListViewContentFormatted("DIAGNOZIS", "{2} - {1}", vbNewLine))
    tPar.AddText(vbNewLine)
    tPar.AddText(tForm.GetControlValue("ORVOSIVELEMENY", "ORVOSIVELEMENY"))

    '----------
    tPar = RTF.addParagraph()
    tPar.AddText(tStrHeader, Font, 8, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)

    tPar = RTF.addParagraph()
    tPar.AddText("Terápia:" & vbNewLine, Font, 11, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)
    tPar.AddText(tForm.FindPanel("GYOGYSZERELES").GetListViewContentFormatted("_AKT_GYOGYSZ", "{2} ({3}): {4}", vbNewLine))
    tPar.AddText(vbNewLine)
    tPar.AddText(tForm.GetControlValue("TERAPIAK", "TERAPIAK"))
    tPar.AddText(vbNewLine)
    tPar.AddText(vbNewLine)
    tStr = tForm.GetControlValue("ORVOSIVELEMENY", "VISSZA_DATUM")
    ' The return date label is printed only when VISSZA_DATUM has a value, so no empty label is
    ' ever printed.
    If Not String.IsNullOrEmpty(tStr) Then
      tPar.AddText("A visszarendelés ideje: ", Font, 11, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)
      tPar.AddText(tStr)
    End If

    If Not HelyList Is Nothing Then HelyList.Rtf = RTF.render()

  End Sub

  '=================================================================================================
  ' Foglalkozás egészségügyi alkalmassági vizsgálati lap
  '=================================================================================================
  Private Sub PrintAlkVizsgLap(ByVal tForm As telroZo.Common.nedForms.nedForm)
    Dim RD As telroZo.Nucleus.Common.RTFDocument
    Dim tPerson As Person
    Dim tStr As String
    Dim tPanel As telroZo.Common.nedForms.nedFormPanel
    Dim Jelolovizsg As telroZo.Common.nedForms.Controls.nedTextInput
    Dim KorlatListView As telroZo.Common.nedForms.nedListView
    Dim tDT As DataTable

    ' The window is built with the GUI DPI scale and the CallBack delegate. Until Loaded is
    ' checked it is neither registered nor shown; a failed load is disposed at once.
    RD = New telroZo.Nucleus.Common.RTFDocument(NucleusApp.GUI.DPIScale, False, True, AddressOf CallBack)
    ' The person is loaded from tForm.ExtraID, which also serves as RootID and as the key for the
    ' illness, medication and exposure lookups below.
    tPerson = Person.GetPerson(tForm.ExtraID, True)

    If Not RD.Loaded Then
      RD.Dispose()
      Exit Sub
    End If

    ' Order matters: the window is registered with FormMgr, given its name, logo and IDs, and
    ' shown before the template is loaded into it. ShowLogo then fills the template's logo field.
    NucleusApp.FormMgr.Add(RD)
    RD.DocName = "AmbLap"
    RD.LogoFile = NucleusApp.AppConfig.Logo
    RD.ParentID = tForm.RecID
    RD.RootID = tForm.ExtraID
    RD.Show()
    RD.HideSaveButton = True                                       ' Nincs Save gomb
    ' The template comes from the embedded resource "Nucleus.VLAP1co.rtf"; every AddCellText call
    ' below addresses a position in that template by three numbers.
    RD.LoadTemplate(New IO.StreamReader(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Nucleus.VLAP1co.rtf")), False)
    RD.ShowLogo() ' Üres logo mező kitöltése

    RD.AddCellText(1, 1, 1, "Vizsgálati lap")

    'Nev, szül_dátum mező kitöltése
    RD.AddCellText(2, 1, 2, tPerson.Nev)
    ' The provider identifier and the doctor's stamp number go into fourth-column positions beside
    ' the patient name and birth date.
    RD.AddCellText(2, 1, 4, NucleusApp.SzolgaltatoAdatok.Azonosito)
    RD.AddCellText(2, 2, 2, tPerson.SzulIdo)
    RD.AddCellText(2, 2, 4, OrvosAdatok.PecsetSzam)
    'Anyja neve mező kitöltése
    RD.AddCellText(2, 3, 2, tPerson.AnyjaNeve)
    'Személyi adat (lakcím)
    RD.AddCellText(3, 1, 2, tPerson.AllLakcim?.Replace(vbNewLine, " "))
    'SzemélyiAzonosításiSzámot nem tölti ki a program

    'A kapcsolás (Magyar TAJ azonosító szám) mező kitöltése
    RD.AddCellText(4, 1, 2, tPerson.TAJ)
    ' NAPLOSORSZAM from the BETEGFORGNAPLO panel is placed next to the TAJ number.
    RD.AddCellText(4, 1, 4, tForm.GetControlValue("BETEGFORGNAPLO", "NAPLOSORSZAM"))

    'A vizsgálat ideje mező kitöltése
    RD.AddCellText(6, 1, 2, Right(tForm.Text, 16))                                         'Kezelőlapon szereplő időt adja vissza

    '==============
    ' PANASZOK és VIZSGÁLATOK
    '--------------
    tStr = ""
    ' The findings text is built up in order: blood pressure and pulse on one line, then the
    ' VIZSGALATOK text, then visus and hearing. For example, only VERNYOMAS "120/80" yields
    ' "Vérnyomás: 120/80    " plus two newlines, because the empty VIZSGALATOK text still triggers
    ' the second newline.
    tPanel = tForm.FindPanel("VIZSGALATOK")
    Jelolovizsg = CType(tPanel.GetControl("VERNYOMAS", False), telroZo.Common.nedForms.Controls.nedTextInput)
    If Not Jelolovizsg.IsEmpty Then
      tStr &= String.Format("Vérnyomás: {0}    ", Jelolovizsg.Text)
    End If
    Jelolovizsg = CType(tPanel.GetControl("PULZUS", False), telroZo.Common.nedForms.Controls.nedTextInput)
    If Not Jelolovizsg.IsEmpty Then
      tStr &= String.Format("Pulzus: {0}", Jelolovizsg.Text)
    End If
    If tStr <> "" Then tStr &= vbNewLine
    tStr &= tPanel.GetControlValue("VIZSGALATOK")
    If tStr <> "" Then tStr &= vbNewLine
    Jelolovizsg = CType(tPanel.GetControl("STATUS_LATAS", False), telroZo.Common.nedForms.Controls.nedTextInput)
    If Not Jelolovizsg.IsEmpty Then
      tStr &= String.Format("Visus: {0}    ", Jelolovizsg.Text)
    End If
    Jelolovizsg = CType(tPanel.GetControl("STATUS_HALLAS", False), telroZo.Common.nedForms.Controls.nedTextInput)
    If Not Jelolovizsg.IsEmpty Then
      tStr &= String.Format("Hallás: {0}", Jelolovizsg.Text)
    End If
    'Vizsgálatok mező kitöltése
    If tStr <> "" Then RD.AddCellText(7, 4, 1, tStr & vbNewLine)        '=> A sor a sablonban úgy lett beállítva, hogy indulás után mindig csak első cellájába kell írni, tehát értéket mindig a(z) (7, 4, 1) pozícióba kell beszúrni.
    ' EGYEB is read while tPanel still points at VIZSGALATOK; its Text fills placeholder {5}
    ' below, after tPanel has been switched to ALK_VELEMENY.
    Jelolovizsg = CType(tPanel.GetControl("EGYEB", False), telroZo.Common.nedForms.Controls.nedTextInput)

    '==============
    ' ALK_VELEMENY
    '--------------
    tPanel = tForm.FindPanel("ALK_VELEMENY")
    ' Combines VIZSG_FOK, VIZSG_TIPUS and BEOSZTAS from ALK_VELEMENY with ELL_TIP and ELL_OK from
    ' BETEGFORGNAPLO and the EGYEB text into one sentence, written to position (7, 2, 1).
    tStr = String.Format("{0} {1} alkalmassági vélemény kiállítása céljából jelentkezik, {2} munkakörben. {3}. {4}. {5}", _
                         tPanel.GetControlValue("VIZSG_FOK"), _
                         tPanel.GetControlValue("VIZSG_TIPUS"), _
                         tPanel.GetControlValue("BEOSZTAS"), _
                         tForm.GetControlValue("BETEGFORGNAPLO", "ELL_TIP"), _
                         tForm.GetControlValue("BETEGFORGNAPLO", "ELL_OK"), _
                         Jelolovizsg.Text _
                         )

    'A vizsgálatkérő által megjelölt munkakör és a vizsgálat jellege megjelenítése (ERDEMes HELyre kiírni)
    RD.AddCellText(7, 2, 1, tStr & vbNewLine)


    '============ Az alkalmassági vélemény mező kitöltése ==============
    'Korlátozások
    '+++++++++++++++
    KorlatListView = CType(tPanel.GetControl("ALK_KORL", False), telroZo.Common.nedForms.nedListView)
    ' When the ALK_KORL control is missing or empty, the fixed text "Korlátozás nélkül" is used.
    ' Otherwise the restrictions start on a new line, one per line, as "{1} /{2}/".
    If Not KorlatListView Is Nothing AndAlso Not KorlatListView.IsEmpty Then
      tStr = vbNewLine & tPanel.GetListViewContentFormatted("ALK_KORL", "{1} /{2}/", vbNewLine)
    Else
      tStr = "Korlátozás nélkül"
    End If
    ' NEXTDATE is cut to its first 10 characters; a shorter or empty value is printed as it is. The result reads
    ' "<ALK_VEL>. <restrictions>." followed by "Következő vizsgálat: <first 10 chars>." on a new
    ' line.
    tStr = String.Format("{0}. {1}. {2}Következő vizsgálat: {3}.", _
                         tPanel.GetControlValue("ALK_VEL"), _
                         tStr, _
                         vbNewLine, _
                         Strings.Left(tPanel.GetControlValue("NEXTDATE"), 10) _
                         )
    ' The fitness opinion, the restrictions and the next examination date all go to position (7,
    ' 10, 1).
    RD.AddCellText(7, 10, 1, tStr & vbNewLine)

    'Kórelőzmények mező kitöltése
    '-----------------------
    tStr = tForm.GetControlValue("KORELOZMENYEK", "KORELOZMENYEK")
    ' Position (7, 6, 1) collects, in this order, the KORELOZMENYEK text, chronic illnesses,
    ' earlier illnesses and regularly taken medications; the last three are passed with the extra
    ' True and False arguments.
    If tStr <> "" Then RD.AddCellText(7, 6, 1, tStr & vbNewLine)

    'Krónikus betegségek listája feltöltése
    '--------------------------------------
    tDT = GetKronbetegsList(tForm.ExtraID)
    ' A Nothing table or an empty formatted string skips the insertion, so missing data leaves the
    ' cell unchanged. The same guard is used for the two lists after it.
    If Not tDT Is Nothing Then
      tStr = FormatKronbetegsList(tDT)
      If tStr <> "" Then RD.AddCellText(7, 6, 1, tStr, True, False)
    End If

    'Korábbi betegségek listája feltöltése
    '-------------------------------------
    tDT = GetKorbetegsList(tForm.ExtraID)
    If Not tDT Is Nothing Then
      tStr = FormatKorbetegsList(tDT)
      If tStr <> "" Then RD.AddCellText(7, 6, 1, tStr, True, False)
    End If

    'Szedett gyógyszerek
    '-------------------
    tDT = GetRendszGyszerek(tForm.ExtraID)
    If Not tDT Is Nothing Then
      tStr = FormatRendszGyszerek(tDT)
      If tStr <> "" Then RD.AddCellText(7, 6, 1, tStr, True, False)
    End If

    'Expozíciók
    '------------------
    tStr = FormatExpozList(GetExpozicioList(tForm.ExtraID), False)
    ' The exposure list is formatted with False here, unlike the True used for the record card,
    ' and is placed at position (7, 8, 1) only when non-empty.
    If tStr <> "" Then RD.AddCellText(7, 8, 1, tStr, True, False)

    'Dátum mező kitöltése
    RD.AddCellText(7, 11, 1, String.Concat(NucleusApp.SzolgaltatoAdatok.Telepules, ", ", Date.Today.ToString("yyyy.MM.dd")))
    'A foglalkozás egészségügyi vizsgálatot végző orvos nevét és pecsétszámát kell itt kitölteni
    RD.AddCellText(10, 1, 2, String.Concat(OrvosAdatok.Nev, " (", OrvosAdatok.PecsetSzam, ")"))
  End Sub
#End Region

End Class
