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
        sheet.SetControlValue("SZURNAPLO", "SZURDAT", Today.ToString("yyyy.MM.dd"))
        sheet.SetControlValue("SZURNAPLO", "SZURTIME", "10:00")
        sheet.FindPanel("SZURESEK_LAP").AddRowToListview("SZURES", {"01", "Vérnyomásmérés"})
        sheet.FindPanel("SZURESEK_LAP").AddRowToListview("SZURES", {"02", "Vércukor"})
        Press(sheet, "BtnSave")
        Assert.Equal(Today.ToString("yyyy.MM.dd"), XmlFunctions.GetXMLAttribute(CardXml(root, "SZURES1"), "SZURDAT"))
        Dim tests = XmlFunctions.GetXMLAllListItems(App.DBConn.GetDataXML($"RecordType='Szuresek' AND Root=(SELECT RecordID FROM Kartonok WHERE Type='SZURES1')"), "SZURES")
        Assert.Equal({"01", "02"}, tests.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("S_KOD"))))
        Press(sheet, "BtnPrint")                                      ' the screening sheet (PKSZ)
        Dim printed = Application.OpenForms.OfType(Of RTFDocument)().Last()
        Assert.Contains($"napja: {Today:yyyy.MM.dd} 10:00", PlainText(printed.Rtf))
        printed.Close()
        ' The ticked questionnaires open for the patient (OpenPKForms).
        Dim before = Application.OpenForms.OfType(Of RTFDocument)().Count()
        For Each pk In {"PK4", "PK12", "PK16", "PK17", "PK18", "PK54"}
            sheet.SetControlValue("PKFORMS", pk, "True")
        Next
        Press(sheet, "OpenPKForms")
        Dim forms = Application.OpenForms.OfType(Of RTFDocument)().Skip(before).ToList()
        Assert.Equal(6, forms.Count)
        Assert.Contains(forms, Function(f) PlainText(f.Rtf).Contains("ALVÁSI APNOE"))
        For Each form In forms
            Assert.Contains("Minta Mária", PlainText(form.Rtf))
            form.Close()
        Next
        sheet.Close()
    End Sub

    <Fact>
    Public Sub GP05_MiniLab_SavesTheLabValues()
        Dim root As Long
        Dim sheet = StartSheet("Btn0307", "LABORNAPLO", root)
        Assert.Equal("12345", sheet.GetControlValue("LABORNAPLO", "ORVKOD"))
        sheet.SetControlValue("LABORNAPLO", "VERCUKOR", "5,4")
        sheet.SetControlValue("LABORNAPLO", "HGBA1C", "6,1")
        Press(sheet, "BtnSave")
        Assert.Equal("5,4", XmlFunctions.GetXMLAttribute(CardXml(root, "Kislabor"), "VERCUKOR"))
        sheet.Close()
    End Sub

    <Fact>
    Public Sub GP06_EConsultationNote_SavesTheNote()
        Dim root As Long
        Dim sheet = StartSheet("Btn0308", "ERENDELES", root)
        Assert.Equal("Minta Mária (1950.01.01)", sheet.GetControlValue("ERENDELES", "_BETEG_ADATAI"))
        sheet.SetControlValue("ERENDELES", "TEMA", "Recept kérés")
        sheet.SetControlValue("ERENDELES", "EREND_FELJEGYZ", "Telefonon kérte a vérnyomásgyógyszerét.")
        Press(sheet, "BtnSave")
        Dim xml = CardXml(root, "ERendelés")
        Assert.Equal("Telefonon kérte a vérnyomásgyógyszerét.", XmlFunctions.GetXMLAttribute(xml, "_EREND_FELJEGYZ"))
        Assert.Equal("Recept kérés", App.DBConn.RunScalarQry("SELECT RecordKey FROM Data WHERE RecordType='ERendeles'"))
        sheet.Close()
    End Sub

    <Fact>
    Public Sub GP07_NurseDiary_SavesTheEntryAndPrintsTheDiary()
        Dim root As Long
        Dim sheet = StartSheet("NEWNN", "NOVERNAPLO", root)
        sheet.FindPanel("NOVERNAPLO").SetComboValue("ELL_TIP", "4")
        sheet.SetControlValue("NOVERNAPLO", "ELL_OK", "RR 130/80")
        sheet.SetControlValue("NOVERNAPLO", "IDOTART", "10")
        Press(sheet, "BtnSave")
        Assert.Equal("4 - Vérnyomásmérés", XmlFunctions.GetXMLAttribute(CardXml(root, "Nővérnapló"), "ELL_TIP"))
        ' The diary of the entries from the period the user picks.
        Dialogs.Answer(Sub(f) f.DialogResult = DialogResult.OK)
        Press(sheet, "_BT1")
        Dim report = Application.OpenForms.OfType(Of nedReportForm)().Last()
        Assert.Contains("RR 130/80", CType(report.GetReportElement("TEXT1"), RichTextBox).Text)
        PrintedPdf(PrintOut(report), "RR 130/80")
        report.Close()
        sheet.Close()
    End Sub

End Class
