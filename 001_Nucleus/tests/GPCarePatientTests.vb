' Walks the patient register through the GP menu and checks the forms, the Kartonok, TAJ and Data
' rows and the printed or reported output. Every test starts with Dialogs.Reset and BeginGP. Most
' then create patients with NewPatient, which returns the opened master card; its Content root or
' ExtraID is then used to query that patient's rows. Windows that buttons open are answered
' through handlers queued with Dialogs.Answer before the Press or Click that shows them. Each test
' closes the forms it opened.
Imports telroZo.Nucleus.Common.DataModel.Kartonok

''' <summary>
''' GP jobs 1–3 behind the licence gate: registering a patient (own or outpatient, or one who left
''' and comes back), finding and opening the patient's master card, and starting a visit sheet.
''' </summary>
Public Class GPCarePatientTests

    <Fact>
    Public Sub GP02_NewOwnPatient_SavesTheMasterCardAndOpensIt()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Dim card = NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
        Dim root = CType(card.Content, Torzskarton).Root
        Assert.Equal("Törzskarton_NO", App.DBConn.RunScalarQry($"SELECT Type FROM Kartonok WHERE Root={root}"))
        Assert.Equal("111 111 110", App.DBConn.RunScalarQry($"SELECT TAJ FROM TAJ WHERE Root={root}"))
        Assert.Equal("00001", card.GetControlValue("REGISZTER", "REGISZTERSZAM"))
        Assert.Equal("Minta", card.GetControlValue("SZEMADAT", "CSALADI_NEV"))
        Assert.Equal("1011", card.GetControlValue("ALL_CIM", "IR_SZAM"))
        card.Close()
        ' Without a TAJ number the patient is registered too: the card row is written with no opening date.
        Dim noTaj = NewPatient(gp, "Teszt", "Tamás", "1960.02.02", "1 - Férfi", "")
        ' The card row is still written, but its DateOpen holds "00000000".
        Assert.Equal("00000000", App.DBConn.RunScalarQry($"SELECT DateOpen FROM Kartonok WHERE Root={CType(noTaj.Content, Torzskarton).Root}"))
        noTaj.Close()
    End Sub

    <Fact>
    Public Sub GP02_NewPatient_WithoutBirthDate_IsRefused()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Click(gp.MainMenu, "Btn0401")
        Dim f = OpenCard("Új saját beteg")
        f.SetControlValue("SZEMADAT", "CSALADI_NEV", "Minta")
        Press(f, "BtnSave")
        Assert.Contains(Dialogs.Messages, Function(m) m.Contains("A születési dátum nem megfelelő"))
        ' The refused save leaves the Kartonok table empty.
        Assert.Equal(0L, CLng(App.DBConn.RunScalarQry("SELECT COUNT(*) FROM Kartonok")))
        f.Close()
    End Sub

    <Fact>
    Public Sub GP02_NewOutpatient_SavesTheOutpatientCard()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Click(gp.MainMenu, "Btn0402")
        Dim f = OpenCard("Új ambuláns beteg")
        FillPatient(f, "Vendég", "Viktor", "1980.05.05", "1 - Férfi", "000 000 000")
        ' GP 46: the passport's type picked, its number and issuer typed in the popup that F1 opens in its field.
        f.FindPanel("SZEMADAT").SetComboValue("SZEM_AZON", "3")
        ' F1 is sent by invoking the field's OnKeyDown through Run, not through a real key press;
        ' the popup may show after the call returns, hence WaitFor.
        Run(f.FindPanel("SZEMADAT").GetControl("AZON_SZ"), "OnKeyDown", New KeyEventArgs(Keys.F1))
        Assert.True(Dialogs.WaitFor(Function() NucleusApplication.IsPopupVisible() AndAlso TypeOf PopupControl() Is AzonSzamExt))
        Dim fields = All(PopupControl()).Where(Function(c) TypeOf c Is TextBox OrElse TypeOf c Is ComboBox).ToList()
        fields(0).Text = "AB123456"
        fields(1).Text = "SRB"
        ButtonOf(PopupControl(), "OK").PerformClick()
        Press(f, "BtnSave")
        Dim card = Application.OpenForms.OfType(Of nedForm)().Last(Function(c) c.RootPanel = "AMB_BETEG_KARTON")
        Assert.Equal("AmbulansBetegKarton", App.DBConn.RunScalarQry("SELECT Type FROM Kartonok"))
        Assert.Equal("Ambuláns", App.DBConn.RunScalarQry("SELECT RecordKey FROM Data WHERE RecordType='Regiszter'"))
        Assert.Equal("Vendég", card.GetControlValue("SZEMADAT", "CSALADI_NEV"))
        ' The temp folder's RTF files are listed before printing, so that Except afterwards leaves
        ' exactly the file this print wrote.
        Dim before = Directory.GetFiles(Path.GetTempPath(), "*.rtf")
        Dialogs.Answer(DialogResult.OK)       ' what to print: the ticked parts
        Press(card, "BtnPrint")
        Assert.Matches("Személyi azonosító:\s*3 - Útlevél: AB123456 \(SRB\)", PlainText(File.ReadAllText(Directory.GetFiles(Path.GetTempPath(), "*.rtf").Except(before).Single())))
        ' GP 2: the month's B300 report gives the visit of the patient without a TAJ ("000 000 000") the passport's type and number.
        Press(card, "UjVizsgalat")
        Dim sheet = Application.OpenForms.OfType(Of nedForm)().Last(Function(c) c.RootPanel = "BETEGFORGNAPLO")
        card.Close()
        ' ELL_OK is set to "0" before saving, as in GP03, so the sheet saves without further
        ' questions.
        sheet.FindPanel("BETEGFORGNAPLO").SetComboValue("ELL_OK", "0")
        Press(sheet, "BtnSave")
        sheet.Close()
        ' The provider identifier is set before the report is built.
        App.SzolgaltatoAdatok.Azonosito = "012345678"
        Dim folder = Path.Combine(App.AppDataFolder, "Jelentesek")
        MonthsReport(gp.MainMenu, folder, "B300JEL", "B300TOLEV", "B300TOLHO")
        ' The report file is read with code page 852. One B_300 line must carry the type code 3
        ' directly followed by the passport number and a space.
        Assert.Contains(File.ReadAllLines(Directory.GetFiles(folder, "N3*").Single(), Text.Encoding.GetEncoding(852)), Function(l) l.StartsWith("B_300") AndAlso l.Contains("3AB123456 "))
        Application.OpenForms.OfType(Of RTFDocument)().Last().Close()
    End Sub

    <Fact>
    Public Sub GP02_ReRegister_ALeftPatient_OpensANewMasterCard()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Dim card = NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
        Dim root = CType(card.Content, Torzskarton).Root
        card.Close()
        ' The patient left (moved to another doctor) and NEAK was told (Status bits 1 and 4).
        App.DBConn.RunSqlCmd($"UPDATE Kartonok SET Status=5, DateClose='{Today:yyyyMMdd}' WHERE Root={root}")
        ' The attribute is inserted in front of the closing "/>" of the card's Data XML, in the
        ' record whose ID is the card's root.
        App.DBConn.RunSqlCmd($"UPDATE Data SET XML=REPLACE(XML, '/>', ' _KIJELENT_JC=""1"" />') WHERE ID={root}")
        Dialogs.Answer(Sub(f) f.DialogResult = DialogResult.OK)       ' the patient search: the first patient
        Dialogs.Answer(Sub(f) f.DialogResult = DialogResult.OK)       ' what to take over: the ticked items
        Click(gp.MainMenu, "Btn0403")
        Dim newRoot = CLng(App.DBConn.RunScalarQry("SELECT MAX(Root) FROM Kartonok WHERE Type='Törzskarton_NO'"))
        Assert.NotEqual(root, newRoot)
        Assert.Equal(newRoot, CLng(App.DBConn.RunScalarQry("SELECT Root FROM TAJ WHERE TAJ='111 111 110'")))
        Dim reopened = Application.OpenForms.OfType(Of nedForm)().Last(Function(c) c.ExtraID = newRoot)
        Assert.Equal("Minta", reopened.GetControlValue("SZEMADAT", "CSALADI_NEV"))
        reopened.Close()
    End Sub

    <Fact>
    Public Sub GP01_FindPatient_OpensTheMasterCard()
        Dialogs.Reset()
        Dim gp = BeginGP()
        NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110").Close()
        NewPatient(gp, "Teszt", "Tamás", "1960.02.02", "1 - Férfi", "333 333 330").Close()
        Dim listed As Integer
        Dialogs.Answer(Sub(f)
                           ' The handler reads the list count before typing, so listed holds both
                           ' patients. The lower-case "teszt" then has to match Teszt Tamás for
                           ' the OK to open his card.
                           Dim q = f.Controls.OfType(Of TextBox)().First()
                           Dim list = f.Controls.OfType(Of ListView)().First()
                           listed = list.Items.Count
                           q.Text = "teszt"
                           f.DialogResult = DialogResult.OK
                       End Sub)
        Click(gp.MainMenu, "Btn02")
        Assert.Equal(2, listed)
        Dim card = Application.OpenForms.OfType(Of nedForm)().Last()
        Assert.Equal("Teszt", card.GetControlValue("SZEMADAT", "CSALADI_NEV"))
        Assert.Equal("Törzskarton_FI", App.DBConn.RunScalarQry($"SELECT Type FROM Kartonok WHERE Root={card.ExtraID}"))
        card.Close()
        ' A card closed (new or reopened) checks no TAJ number the user did not type.
        Assert.DoesNotContain(Dialogs.Messages, Function(m) m.Contains("TAJ"))
    End Sub

    <Fact>
    Public Sub GP03_NewVisitSheet_SavesTheSheetWithItsLogNumber()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Dim card = NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
        Dim sheet = SheetFor(gp, "Btn03")
        Assert.Equal("00001", sheet.GetControlValue("BETEGFORGNAPLO", "REGISZTERSZAM"))
        sheet.SetControlValue("PANASZOK", "PANASZOK", "Fejfájás")
        sheet.FindPanel("BETEGFORGNAPLO").SetComboValue("ELL_OK", "0")
        Press(sheet, "BtnSave")
        Dim rec = CLng(App.DBConn.RunScalarQry($"SELECT RecordID FROM Kartonok WHERE Type='VizsgalatiLap' AND Root={card.ExtraID}"))
        ' The record key is "0", then today's month and day, then "1001". For example, on 15 March
        ' it reads "003151001".
        Assert.Equal($"0{Today:MMdd}1001", App.DBConn.GetRecordKey(rec))
        ' The complaint is stored as a separate Panasz record under the sheet's record ID, with
        ' the text in its _PANASZOK attribute.
        Assert.Equal("Fejfájás", XmlFunctions.GetXMLAttribute(App.DBConn.GetDataXML($"Root={rec} AND RecordType='Panasz'"), "_PANASZOK"))
        sheet.Close()
        card.Close()
        ' An outpatient's sheet, started from the outpatient card, is saved once that card is closed.
        Click(gp.MainMenu, "Btn0402")
        Dim f = OpenCard("Új ambuláns beteg")
        FillPatient(f, "Vendég", "Viktor", "1980.05.05", "1 - Férfi", "222 222 220")
        Press(f, "BtnSave")
        Dim amb = Application.OpenForms.OfType(Of nedForm)().Last(Function(c) c.RootPanel = "AMB_BETEG_KARTON")
        Press(amb, "UjVizsgalat")
        sheet = Application.OpenForms.OfType(Of nedForm)().Last(Function(c) c.RootPanel = "BETEGFORGNAPLO")
        amb.Close()
        sheet.FindPanel("BETEGFORGNAPLO").SetComboValue("ELL_OK", "0")
        Press(sheet, "BtnSave")
        Assert.Equal(1L, CLng(App.DBConn.RunScalarQry($"SELECT COUNT(*) FROM Kartonok WHERE Type='VizsgalatiLap' AND Root={amb.ExtraID}")))
        sheet.Close()
    End Sub

End Class
