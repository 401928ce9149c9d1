Imports telroZo.Common.nedReports

''' <summary>
''' GP jobs 4–7 behind the licence gate: the patient's other sheets, each started from its menu
''' item for the patient chosen in the search and saved as its card: complex screening, mini-lab,
''' e-consultation note and the nurse diary (with its printout).
''' </summary>
Public Class GPCareSheetTests

    ''' <summary>Begins GP with one patient and starts the sheet of that menu item for them; returns the sheet.</summary>
    Private Shared Function StartSheet(item As String, rootPanel As String, ByRef root As Long) As nedForm
        Dialogs.Reset()
        Dim gp = BeginGP()
        Dim card = NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
        root = card.ExtraID
        card.Close()
        Return SheetFor(gp, item, rootPanel)
    End Function

    ''' <summary>The record (XML) of the patient's card of that type.</summary>
    Private Shared Function CardXml(root As Long, type As String) As String
        Return App.DBConn.GetDataXML($"ID=(SELECT RecordID FROM Kartonok WHERE Root={root} AND Type='{type}')")
    End Function

    <Fact>
    Public Sub GP04_ComplexScreening_SavesTheScreeningAndItsTests()
        Dim root As Long
        Dim sheet = StartSheet("Btn0304", "SZURNAPLO", root)
        Assert.Equal("00001", sheet.GetControlValue("SZURNAPLO", "REGISZTERSZAM"))
        Dim day = Today.AddDays(-20).ToString("yyyy.MM.dd")             ' a screening written down later
        sheet.SetControlValue("SZURNAPLO", "SZURTIME", "10:00")
        ' The periodic screenings offered for the patient's age and sex (SZURESEK); two are picked.
        TableTool(sheet.FindPanel("SZURES_LISTA").GetControl("SZURES"), "Időszakos szűrések")
        Dim offer = OpenPopup().Controls.OfType(Of ListView)().Single()
        Assert.Equal({"[080] Vérnyomásmérés", "[090] Vércukor meghatározása", "[100] Koleszterinszint meghatározása"}, offer.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text))
        offer.Items(0).Checked = True
        offer.Items(1).Checked = True
        Run(OpenPopup(), "Pick")
        ' Without its day the screening is refused with the reason, and nothing of it is stored.
        Dim rows = Function() App.DBConn.RunScalarQry("SELECT (SELECT COUNT(*) FROM Data) + (SELECT COUNT(*) FROM Kartonok)")
        Dim stored = rows()
        Press(sheet, "BtnSave")
        Assert.Contains(Dialogs.Messages, Function(m) m.Contains("SZURNAPLO kötelező adatai nincsenek kitöltve"))
        Assert.Equal(stored, rows())
        sheet.SetControlValue("SZURNAPLO", "SZURDAT", day)
        Press(sheet, "BtnSave")
        Assert.Equal(day, XmlFunctions.GetXMLAttribute(CardXml(root, "SZURES1"), "SZURDAT"))
        Press(sheet, "BtnPrint")                                      ' the screening sheet (PKSZ)
        Dim printed = Application.OpenForms.OfType(Of RTFDocument)().Last()
        Assert.Contains($"napja: {day} 10:00", PlainText(printed.Rtf))
        Assert.Contains($"Naplósorszám: 0{Today.AddDays(-20):MMdd}1001", PlainText(printed.Rtf))   ' the log number of the screening's day
        printed.Close()
        ' The ticked questionnaires open for the patient (OpenPKForms); FINDRISC takes the sheet's measures.
        Dim before = Application.OpenForms.OfType(Of RTFDocument)().Count()
        For Each pk In {"PK4", "PK12", "PK13", "PK16", "PK17", "PK18", "PK54"}
            sheet.SetControlValue("PKFORMS", pk, "True")
        Next
        sheet.SetControlValue("VIZSGALATOK", "MAGASSAG", "170")
        sheet.SetControlValue("VIZSGALATOK", "TESTSULY", "90")
        sheet.SetControlValue("VIZSGALATOK", "DEREKKORF", "100")
        Press(sheet, "OpenPKForms")
        Dim risk = Application.OpenForms.OfType(Of nedReportForm)().Single()
        ' 76 years: 4 points, BMI 31,1: 3 points, a woman's waist of 100 cm: 4 points; the answers add 2 + 1 + 0 + 5 + 3.
        Assert.Equal({"4", "3", "4"}, {"PT1", "PT2", "PT3"}.Select(Function(n) risk.GetReportElement(n).Text))
        For Each tick In {"P4-2", "P5-1", "P6-0", "P7-5", "P8-3"}
            GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(risk.GetReportElement(tick), {EventArgs.Empty})
        Next
        SaveDocument(risk)
        Assert.Contains("PTOSSZ=""22""", App.DBConn.GetDataXML($"ID=(SELECT ReportRecordID FROM Dokumentumok WHERE Root={root} AND ReportName='FINDRISC2')"))
        PrintedPdf(PrintOut(risk), "Minta Mária", "Összpontszám: 22")
        risk.Close()
        Dim forms = Application.OpenForms.OfType(Of RTFDocument)().Skip(before).ToList()
        Assert.Equal(6, forms.Count)
        Assert.Contains(forms, Function(f) PlainText(f.Rtf).Contains("ALVÁSI APNOE"))
        For Each form In forms
            Assert.Contains("Minta Mária", PlainText(form.Rtf))
            form.Close()
        Next
        sheet.Close()
        ' The master card lists the screenings on the screening's day.
        Dialogs.Answer(DialogResult.OK)                               ' the patient search: the patient
        Click(Global.Nucleus.Program.GP.MainMenu, "Btn02")
        Dim card = Application.OpenForms.OfType(Of nedForm)().Last()
        Dim done = card.FindPanel("SZURESEK").FindListView("_SZURESEK").Items.Cast(Of ListViewItem)()
        Assert.Equal({$"{day} 080 - Vérnyomásmérés", $"{day} 090 - Vércukor meghatározása"}, done.Select(Function(i) $"{i.Text} {i.SubItems(1).Text}"))
        card.Close()
    End Sub

    <Fact>
    Public Sub GP05_MiniLab_SavesTheLabValues()
        Dim root As Long
        Dim sheet = StartSheet("Btn0307", "LABORNAPLO", root)
        Assert.Equal("12345", sheet.GetControlValue("LABORNAPLO", "ORVKOD"))
        sheet.SetControlValue("LABORNAPLO", "VERCUKOR", "5,4")
        sheet.SetControlValue("LABORNAPLO", "HGBA1C", "6,1")
        ' Written down later for a past day ("Utólagos rögzítés"): saved on that day.
        Dim day = Today.AddDays(-10).ToString("yyyy.MM.dd")
        Dialogs.Answer(Sub(f)
                           f.Controls.OfType(Of nedFormPanel)().Single().SetControlValue("DATUM", day)
                           PressCaption(f, "OK")
                       End Sub)
        Press(sheet, "_BT2")
        Assert.Equal("5,4", XmlFunctions.GetXMLAttribute(CardXml(root, "Kislabor"), "VERCUKOR"))
        sheet.Close()
        ' The master card's visits say what the visit was and its day.
        Dialogs.Answer(DialogResult.OK)                               ' the patient search: the patient
        Click(Global.Nucleus.Program.GP.MainMenu, "Btn02")
        Dim card = Application.OpenForms.OfType(Of nedForm)().Last()
        Dim visit = CType(card.FindPanel("MEGJELENESEK").GetControl("_MEGJELENESEK"), Controls.nedTableView).TableControl.Items.Cast(Of ListViewItem)().Single()
        Assert.Equal("Kislabor", visit.SubItems(1).Text)
        Assert.Equal($"{day} 08:00", visit.Text)
        card.Close()
    End Sub

    <Fact>
    Public Sub GP06_EConsultationNote_SavesTheNote()
        Dim root As Long
        Dim sheet = StartSheet("Btn0308", "ERENDELES", root)
        Assert.Equal("Minta Mária (1950.01.01)", sheet.GetControlValue("ERENDELES", "_BETEG_ADATAI"))
        sheet.SetControlValue("ERENDELES", "TEMA", "Recept kérés")
        sheet.SetControlValue("ERENDELES", "EREND_FELJEGYZ", "{\rtf1\ansi{\fonttbl{\f0 Arial;}}\f0\fs20 {\b Telefonon} k\'e9rte a v\'e9rnyom\'e1sgy\u243?gyszer\'e9t.}")
        Press(sheet, "BtnSave")
        Dim xml = CardXml(root, "ERendelés")
        Assert.Equal("Telefonon kérte a vérnyomásgyógyszerét.", XmlFunctions.GetXMLAttribute(xml, "_EREND_FELJEGYZ"))
        Assert.Equal("Recept kérés", App.DBConn.RunScalarQry("SELECT RecordKey FROM Data WHERE RecordType='ERendeles'"))
        Press(sheet, "BtnPrint")                                      ' the note as a document (ERendeles)
        Dim doc = Application.OpenForms.OfType(Of nedReportForm)().Last()
        PrintedPdf(PrintOut(doc), "Recept kérés", "Telefonon kérte a vérnyomásgyógyszerét.", $"naplósorszám: 0{Today:MMdd}1001",
                   $"A találkozó ideje: {Today:yyyy.MM.dd} {sheet.GetControlValue("ERENDELES", "_TIME")}")
        doc.Close()
        sheet.Close()
        ' The same day the menu item offers today's note again: Yes reopens it.
        Dialogs.Answer(DialogResult.OK)                               ' the patient search: the patient
        Dialogs.Answer(DialogResult.Yes)
        Click(Global.Nucleus.Program.GP.MainMenu, "Btn0308")
        sheet = Application.OpenForms.OfType(Of nedForm)().Last(Function(f) f.RootPanel = "ERENDELES")
        Assert.Equal("Telefonon kérte a vérnyomásgyógyszerét.", sheet.FindPanel("ERENDELES").GetControl("EREND_FELJEGYZ").Text.TrimEnd())
        Assert.Contains("\b", CType(sheet.FindPanel("ERENDELES").GetControl("EREND_FELJEGYZ"), RichTextBox).Rtf)
        sheet.Close()
    End Sub

    <Fact>
    Public Sub GP07_NurseDiary_SavesTheEntryAndPrintsTheDiary()
        Dim root As Long
        Dim sheet = StartSheet("NEWNN", "NOVERNAPLO", root)
        sheet.FindPanel("NOVERNAPLO").SetComboValue("ELL_TIP", "K")
        sheet.SetControlValue("NOVERNAPLO", "ELL_OK", "RR 130/80")
        sheet.SetControlValue("NOVERNAPLO", "IDOTART", "10")
        Press(sheet, "BtnSave")
        Assert.Equal("K - Kezelés (kötözés, injekció, vérvétel)", XmlFunctions.GetXMLAttribute(CardXml(root, "Nővérnapló"), "ELL_TIP"))
        Press(sheet, "BtnPrint")                                      ' the care sheet (VLAP2) with the entry's time
        Dim printed = Application.OpenForms.OfType(Of RTFDocument)().Last()
        Assert.Contains($"{Today:yyyy.MM.dd} {sheet.GetControlValue("NOVERNAPLO", "_TIME")}", PlainText(printed.Rtf))
        printed.Close()
        ' The diary of the entries from the period the user picks.
        Dialogs.Answer(Sub(f) f.DialogResult = DialogResult.OK)
        Press(sheet, "_BT1")
        Dim report = Application.OpenForms.OfType(Of nedReportForm)().Last()
        Assert.Contains("RR 130/80", CType(report.GetReportElement("TEXT1"), RichTextBox).Text)
        PrintedPdf(PrintOut(report), "RR 130/80")
        report.Close()
        sheet.Close()
        ' A second entry, written down later for the first of the month ("Utólagos rögzítés").
        Dim gp = Global.Nucleus.Program.GP
        Dialogs.Answer(DialogResult.OK)                               ' the patient search: the patient
        Dialogs.Answer(DialogResult.No)                               ' not today's entry: a new one
        Click(gp.MainMenu, "NEWNN")
        sheet = Application.OpenForms.OfType(Of nedForm)().Last(Function(f) f.RootPanel = "NOVERNAPLO" AndAlso f.RecID = 0)
        sheet.FindPanel("NOVERNAPLO").SetComboValue("ELL_TIP", "A")
        Dim first = Today.AddDays(1 - Today.Day).ToString("yyyy.MM.dd")
        Dialogs.Answer(Sub(f)
                           f.Controls.OfType(Of nedFormPanel)().Single().SetControlValue("DATUM", first)
                           f.Controls.OfType(Of nedFormPanel)().Single().SetControlValue("IDOPONT", "11:20")
                           PressCaption(f, "OK")
                       End Sub)
        Press(sheet, "_BT2")
        Assert.Equal(Today.AddDays(1 - Today.Day).ToString("yyyyMMdd"), App.DBConn.RunScalarQry($"SELECT DateOpen FROM Kartonok WHERE RecordID={sheet.RecID}"))
        sheet.Close()
        ' The master card lists the entry at the day and time it was written down for.
        Dialogs.Answer(DialogResult.OK)                               ' the patient search: the patient
        Click(gp.MainMenu, "Btn02")
        Dim card = Application.OpenForms.OfType(Of nedForm)().Last()
        Assert.Contains($"{first} 11:20", CType(card.FindPanel("MEGJELENESEK").GetControl("_MEGJELENESEK"), Controls.nedTableView).TableControl.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text))
        card.Close()
        ' The month's nurse report counts the entries by their types' letters.
        Dim monthly = ""
        Dialogs.Answer(Sub(f)
                           CType(f.Controls.Find("RB_ANAPLO", True).Single(), RadioButton).Checked = True
                           f.Controls.Find("ANAPL_EV", True).Single().Text = Today.Year.ToString()
                           f.Controls.Find("ANAPL_HO", True).Single().Text = Today.ToString("MM")
                           CType(f.Controls.Find("OK_Button", True).Single(), Button).PerformClick()
                           Dim doc = Application.OpenForms.OfType(Of RTFDocument)().Last()
                           monthly = PlainText(doc.Rtf)
                           doc.Close()
                           f.Close()
                       End Sub)
        Click(gp.MainMenu, "Btn0104")
        Assert.Contains("A típusú ellátások: 1", monthly)
        Assert.Contains("K típusú ellátások: 1", monthly)
        Assert.Contains("Ellátások összesen: 2", monthly)
    End Sub

End Class
