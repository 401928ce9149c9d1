''' <summary>
''' The CO cards behind the licence gate: employers, employees and their master cards, fitness
''' exams and exam sheets (CO jobs 1–5, 30, 31, 37), driven from the menu and the cards' buttons.
''' </summary>
Public Class COCardTests

    <Fact>
    Public Sub CO05_Employers_ANewEmployerIsSavedAndListed()
        ' Clears the dialog state first, so the messages asserted below come only from this test's
        ' clicks.
        Dialogs.Reset()
        Dim co = BeginCO()
        ' The answer is queued before the menu click because the dialog that Btn05 opens is
        ' answered while that click is still running; pressing B_UjMunkaltato there is what opens
        ' the employer card taken at the next line.
        Dialogs.Answer(Sub(f) Press(f, "B_UjMunkaltato"))
        Click(co.MainMenu, "Btn05")
        Dim card = OpenCard("Munkáltató")
        ' Without its name the employer is refused with the reason, and nothing of it is stored.
        card.SetControlValue("SZEKHELY", "HELYSEG", "Budapest")
        ' A lambda, so the total of both tables can be read before and after a save. An unchanged
        ' sum shows that the refused save added nothing to either table.
        Dim rows = Function() App.DBConn.RunScalarQry("SELECT (SELECT COUNT(*) FROM Data) + (SELECT COUNT(*) FROM Kartonok)")
        Dim stored = rows()
        ' Only the settlement is filled here, so this first save must fail on the missing name.
        Press(card, "BtnSave")
        Assert.Contains(Dialogs.Messages, Function(m) m.Contains("MUNKALTATO kötelező adatai nincsenek kitöltve"))
        Assert.Equal(stored, rows())
        ' NEV and ROV_NEV are the data the message asked for; with them the second save goes
        ' through.
        card.SetControlValue("MUNKALTATO", "NEV", "Gyár Kft.")
        card.SetControlValue("MUNKALTATO", "ROV_NEV", "Gyár")
        Press(card, "BtnSave")
        card.Close()
        ' The card's RecID is still read after Close, and its Kartonok row must carry the employer
        ' type.
        Assert.Equal("Munkáltató", App.DBConn.RunScalarQry($"SELECT Type FROM Kartonok WHERE RecordID={card.RecID}"))

        Dim listed As String() = Nothing
        Dialogs.Answer(Sub(f)
                           ' Each list row is reduced to sub-items 1 to 3 joined by "|". The one
                           ' expected row, "Gyár|Gyár Kft.|Budapest", puts ROV_NEV, NEV and the
                           ' settlement in that order, and proves the employer saved above is the
                           ' only one listed.
                           listed = f.Controls.Find("MunkaltatokList", True).OfType(Of ListView).Single().Items.Cast(Of ListViewItem).Select(Function(i) $"{i.SubItems(1).Text}|{i.SubItems(2).Text}|{i.SubItems(3).Text}").ToArray()
                           Press(f, "B_OK")
                       End Sub)
        Click(co.MainMenu, "Btn05")
        Assert.Equal({"Gyár|Gyár Kft.|Budapest"}, listed)
    End Sub

    <Fact>
    Public Sub CO04_NewEmployee_IsRegisteredAtTheActiveEmployerAndTheMasterCardOpens()
        Dialogs.Reset()
        Dim co = BeginCO()
        Dim employer = COData.Employer(co, "Gyár Kft.")
        ' OPT1 is pressed in the dialog that Btn04 shows before the new-employee card appears.
        Dialogs.Answer(Sub(f) Press(f, "OPT1"))
        Click(co.MainMenu, "Btn04")
        Dim card = OpenCard("Új dolgozó")
        Assert.Equal("Gyár Kft.", card.GetControlValue("DOLGMUNKAHELY", "MUNKALTATO"))
        card.SetControlValue("SZEMADAT", "CSALADI_NEV", "Kovács")
        card.SetControlValue("SZEMADAT", "KERESZTNEV", "János")
        card.SetControlValue("SZEMADAT", "SZUL_IDO", "1970.01.01")
        card.SetControlValue("SZEMADAT", "NEM", "1 - Férfi")
        card.SetControlValue("SZEMADAT", "TAJSZAM", "111 111 110")
        card.SetControlValue("BEOSZTAS", "BEOSZTAS", "Lakatos")
        Press(card, "BtnSave")

        ' The TAJ table maps the TAJ number to the employee's root record, which is how the saved
        ' employee is found here.
        Dim root = CLng(App.DBConn.RunScalarQry("SELECT Root FROM TAJ WHERE TAJ='111 111 110'"))
        ' The master card is filed under the root with the employer as ExtraID. Here the sex is "1
        ' - Férfi" and the type expected is Törzskarton_FI; COData.Employee pairs "2 - Nő" with
        ' Törzskarton_NO.
        Assert.Equal("Törzskarton_FI", App.DBConn.RunScalarQry($"SELECT Type FROM Kartonok WHERE Root={root} AND ExtraID={employer}"))
        ' In an otherwise empty database the first employee gets register key 00001.
        Assert.Equal("00001", App.DBConn.RunScalarQry($"SELECT RecordKey FROM Data WHERE ID={root} AND RecordType='Regiszter'"))
        ' The save itself opens the master card; no menu click comes between.
        Dim master = OpenCard("Törzskarton")
        Assert.Equal("Kovács", master.GetControlValue("SZEMADAT", "CSALADI_NEV"))
        Assert.Equal("Lakatos", master.GetControlValue("BEOSZTAS", "BEOSZTAS"))
        master.Close()
    End Sub

    <Fact>
    Public Sub CO04_NewEmployee_WithoutAnyEmployerIsRefusedWithAMessage()
        Dialogs.Reset()
        Dim co = BeginCO()
        ' No employer exists, so Btn04 must stop with a message and open no form.
        Click(co.MainMenu, "Btn04")
        ' The two sentences of the refusal are joined by vbCrLf into one message.
        Assert.Contains("Új dolgozó: Az adatbázisban még nincs munkáltató rögzítve!" & vbCrLf & "Új dolgozó rögzítése előtt egy munkáltatót is fel kell vinnie!", Dialogs.Messages)
        Assert.Empty(Application.OpenForms.OfType(Of nedForm))
    End Sub

    <Fact>
    Public Sub CO01_FindEmployee_OpensTheMasterCardOfTheChosenEmployee()
        Dialogs.Reset()
        Dim co = BeginCO()
        Dim employer = COData.Employer(co, "Gyár Kft.")
        ' A second employee is added so that the finder really has to choose between two people.
        COData.Employee(employer, "Kiss", "Éva", "1980.02.02", "222 222 220")
        Dim root = COData.Employee(employer, "Nagy", "Ilona", "1985.03.03", "333 333 330")
        Dim master = COData.OpenFor(co, "Btn02", "Nagy Ilona", "Törzskarton")
        Assert.Equal("Nagy", master.GetControlValue("SZEMADAT", "CSALADI_NEV"))
        Assert.Equal("333 333 330", master.GetControlValue("SZEMADAT", "TAJSZAM"))
        Assert.Equal(root, master.ExtraID)
        ' The exposures', screenings' and vaccinations' lists show titles, not their members' names.
        Dim titles = Function(l As String) String.Join("|", master.Controls.Find(l, True).OfType(Of ListView).Single().Columns.Cast(Of ColumnHeader).Select(Function(c) c.Text))
        Assert.Equal({"|Felismerés ideje|Megszűnt|Típus|Expozíció|Érték|Megjegyzés", "ID|Dátum|Kód|Szűrés", "ID|Dátum|Oltóanyag|Olt.a. száma|Megjegyzés"}, {"DolgExpoziciok", "SZURES", "_OLTASOK"}.Select(titles).ToArray())
        master.Close()
    End Sub

    <Fact>
    Public Sub CO02_NewFitnessExam_SavesTheOpinionWithItsLimitationAndRenewsTheMasterCard()
        Dialogs.Reset()
        Dim co = BeginCO()
        Dim root = COData.Employee(COData.Employer(co, "Gyár Kft."), "Kiss", "Éva", "1980.02.02", "222 222 220")
        ' Btn0305 opens the fitness-exam card, whose title starts with the employee's name.
        Dim card = COData.OpenFor(co, "Btn0305", "Kiss", "Kiss Éva")
        ' The job is prefilled from the Beosztas record that COData.Employee writes.
        Assert.Equal("Lakatos", card.GetControlValue("ALK_VELEMENY", "BEOSZTAS"))
        card.SetControlValue("BETEGFORGNAPLO", "ELL_TIP", "2 - Időszakos alkalmassági vizsgálat")
        ' The periodic exam's reasons (ELL_OK_A 10 and 13), the periodic one chosen.
        Dim ok = CType(card.FindPanel("BETEGFORGNAPLO").GetControl("ELL_OK"), ComboBox)
        Assert.Equal({"10", "13"}, ok.Items.Cast(Of nedFormPanel.ComboItem).Select(Function(i) i.Value).ToArray())
        ' The combo's text is that of the chosen item, so this checks which reason was selected,
        ' not only which ones are offered.
        Assert.Equal("Az előírt időközönként esedékes vizsgálat", ok.Text)
        card.SetControlValue("ALK_VELEMENY", "ALK_VEL", "ALKALMAS")
        card.SetControlValue("ALK_VELEMENY", "NEXTDATE", "2030.06.30")
        ' A driving-licence limitation typed as its code gets its text.
        Dim korl = CType(card.FindPanel("VEN").GetControl("ALKKORL"), Controls.nedTableView).TableControl
        Dim nf = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        ' BeginEdit and EndEdit are non-public, so they are called by reflection. The edit opens
        ' on the first row's column 0, and EndEdit(True) commits the typed code, which fills
        ' sub-item 1 with the code's text.
        GetType(nedListView).GetMethod("BeginEdit", nf).Invoke(korl, {korl.Items(0), 0})
        korl.EditBox.Text = "01"
        GetType(nedListView).GetMethod("EndEdit", nf).Invoke(korl, {True})
        Assert.Equal({"01", "Látásjavítás és/vagy szemvédelem"}, {korl.Items(0).Text, korl.Items(0).SubItems(1).Text})
        Press(card, "BtnSave")
        card.Close()

        ' The saved fitness exam is the employee's Kartonok row of type Alkalmassagi; its RecordID
        ' roots the opinion data.
        Dim sheet = CLng(App.DBConn.RunScalarQry($"SELECT RecordID FROM Kartonok WHERE Root={root} AND Type='Alkalmassagi'"))
        Assert.Contains("ALK_VEL=""ALKALMAS""", App.DBConn.GetDataXML($"Root={sheet} AND RecordType='Alkvel'"))
        Assert.Contains("_ELL_OK=""13""", App.DBConn.GetDataXML($"ID={sheet}"))
        ' The next-exam date is written into the master card's RecordKey; that is the renewal the
        ' test's name refers to.
        Assert.Equal("2030.06.30", App.DBConn.RunScalarQry($"SELECT RecordKey FROM Data WHERE Root={root} AND RecordType='Torzskart'"))
    End Sub

    <Fact>
    Public Sub CO03_NewExamSheet_IsLoggedWithItsNumberComplaintsAndProcedures()
        Dialogs.Reset()
        Dim co = BeginCO()
        Dim root = COData.Employee(COData.Employer(co, "Gyár Kft."), "Kiss", "Éva", "1980.02.02", "222 222 220")
        Dim card = COData.OpenFor(co, "Btn0306", "Kiss", "Kiss Éva")
        card.SetControlValue("BETEGFORGNAPLO", "ELL_TIP", "5 - Ambuláns ellátás")
        card.SetControlValue("PANASZOK", "PANASZOK", "Hátfájás")
        ' A procedure typed as its OENO code gets its name.
        App.DBConn.RunSqlCmd("INSERT INTO OENO (OENO_KOD, OENO_NEV) VALUES ('11040', 'Foglalkozás-egészségügyi vizsgálat')")
        Dim oeno = CType(card.FindPanel("BEAVATKOZASOK").GetControl("OENOList"), nedListView)
        Dim nf = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        GetType(nedListView).GetMethod("BeginEdit", nf).Invoke(oeno, {oeno.Items(0), 0})
        oeno.EditBox.Text = "11040"
        GetType(nedListView).GetMethod("EndEdit", nf).Invoke(oeno, {True})
        Assert.Equal("Foglalkozás-egészségügyi vizsgálat", oeno.Items(0).SubItems(1).Text)
        Press(card, "BtnSave")
        card.Close()

        Dim sheet = CLng(App.DBConn.RunScalarQry($"SELECT RecordID FROM Kartonok WHERE Root={root} AND Type='VizsgalatiLap'"))
        ' The log number is "0", then today's MMdd, then "1001". On a 14 March that gives "0" &
        ' "0314" & "1001" = "003141001".
        Assert.Equal($"0{Today:MMdd}1001", App.DBConn.GetRecordKey(sheet))
        Assert.Contains("Hátfájás", App.DBConn.GetDataXML($"Root={sheet} AND RecordType='Panasz'"))
        Assert.Contains("OENO_KOD=""11040""", App.DBConn.GetDataXML($"Root={sheet} AND RecordType='OENO'"))

        ' A back-dated sheet (_BT2): an empty day is refused; the day given saves it at once under that day's log number.
        Dim day = Today.AddDays(-7)                                     ' within the year that the card lists
        Choose("Kiss")
        ' A sheet already exists for today, so the question that follows is answered No to get a
        ' new sheet rather than today's.
        Dialogs.Answer(DialogResult.No)                                 ' not today's sheet again: a new one
        Click(co.MainMenu, "Btn0306")
        Dim back = OpenCard("Kiss Éva")
        Dialogs.Answer(Sub(f)
                           Dim ok = CType(f.AcceptButton, Button)
                           Later(f, Sub() ok.PerformClick(), Sub()
                                                                 CType(f, PanelDialog).GetDialogPanel().SetControlValue("DATUM", $"{day:yyyy.MM.dd}")
                                                                 ok.PerformClick()
                                                             End Sub)
                       End Sub)
        ' _BT2 starts the back-dated entry. Saving happens inside the dialog, so the card is then
        ' closed without its own save.
        Press(back, "_BT2")
        Assert.Contains("Betegnapló visszamenőleges rögzítése: Nincs minden kötelező adat kitöltve!", Dialogs.Messages)
        back.Close()
        Dim master = COData.OpenFor(co, "Btn02", "Kiss", "Törzskarton")
        Dim visits = CType(master.Controls.Find("_MEGJELENESEK", True).Single(), Controls.nedTableView).TableControl
        ' Sub-item 2 of the visits list holds the log numbers, today's first. Both end in 1001
        ' because the numbering depends on the day: each is the first sheet of its day.
        Assert.Equal({$"0{Today:MMdd}1001", $"0{day:MMdd}1001"}, visits.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(2).Text).ToArray())
        ' The back-dated visit is logged at 08:00 on the day given.
        Assert.StartsWith($"{day:yyyy.MM.dd} 08:00", visits.Items(1).Text)
        master.Close()
    End Sub

    <Fact>
    Public Sub CO31_PrintSheets_TheExamSheetTheOpinionAndTheMasterCardShowTheirData()
        Dialogs.Reset()
        Dim co = BeginCO()
        COData.Employee(COData.Employer(co, "Gyár Kft."), "Kiss", "Éva", "1980.02.02", "222 222 220")
        Dim master = COData.OpenFor(co, "Btn02", "Kiss", "Törzskarton")
        Press(master, "BtnEdit")
        master.SetControlValue("DOLGMUNKAHELY", "TORZSSZAM", "TP-4471")   ' the employee's registry number, which the opinion prints
        Press(master, "BtnSave")
        Press(master, "BtnPrint")
        ' Printed returns one element's text and checks the printed PDF for all the given texts.
        Assert.Contains("Kiss Éva", COData.Printed("Törzskarton", "TEXT1", "Kiss Éva", "222 222 220"))
        master.Close()
        Dim sheet = COData.OpenFor(co, "Btn0306", "Kiss", "Kiss Éva")
        sheet.SetControlValue("PANASZOK", "PANASZOK", "Hátfájás")
        Press(sheet, "BtnSave")
        Press(sheet, "BtnPrint")
        Assert.Contains("Hátfájás", COData.Printed("Vizsgálati Lap", "Szöveg", "Vizsgálati Lap", "Név: Kiss Éva", "TAJ szám: 222 222 220", "Panaszok: Hátfájás"))
        sheet.Close()

        Dim alk = COData.OpenFor(co, "Btn0305", "Kiss", "Kiss Éva")
        alk.SetControlValue("ALK_VELEMENY", "ALK_VEL", "NEM ALKALMAS")
        alk.SetControlValue("ALK_VELEMENY", "INDOK", "Szédülés")
        Press(alk, "BtnSave")
        ' With PrintAlkVizsg on, the print offers a choice: OPT1 gives the exam sheet as an RTF
        ' window, OPT2 gives the opinion report.
        App.GlobalOptions.PrintAlkVizsg = True                          ' the settings' choice: the exam sheet (VLAP1co) or the opinion
        Dialogs.Answer(Sub(d) Press(d, "OPT1"))
        Press(alk, "BtnPrint")
        ' The newest RTFDocument is the one this print opened.
        Assert.Contains("Kiss Éva", Box(Application.OpenForms.OfType(Of RTFDocument).Last()).Text)
        Assert.Contains("Dr. Teszt Elek (12345)", Box(Application.OpenForms.OfType(Of RTFDocument).Last()).Text)
        Dialogs.Answer(Sub(d) Press(d, "OPT2"))
        App.GlobalOptions.PrintMvallID = True
        Press(alk, "BtnPrint")
        ' Both options live in the shared App.GlobalOptions, so they are switched back off once
        ' their prints are done.
        App.GlobalOptions.PrintAlkVizsg = False
        App.GlobalOptions.PrintMvallID = False
        Dim opinion = COData.Printed("orvosi alkalmassági vélemény", "Szöveg", "Név: Kiss Éva", "TAJ szám: 222 222 220", "Gyár Kft.", "NEM ALKALMAS", "Szédülés", "A dolgozó törzsszáma: TP-4471")
        Assert.Contains("NEM ALKALMAS", opinion)
        Assert.Contains("Szédülés", opinion, StringComparison.Ordinal)
        Assert.Contains("Gyár Kft.", opinion)
        ' A fit opinion without a next exam date prints its exam sheet with the date left empty.
        alk.SetControlValue("ALK_VELEMENY", "ALK_VEL", "ALKALMAS")
        alk.SetControlValue("ALK_VELEMENY", "NEXTDATE", "")
        App.GlobalOptions.PrintAlkVizsg = True
        Dialogs.Answer(Sub(d) Press(d, "OPT1"))
        Press(alk, "BtnPrint")
        App.GlobalOptions.PrintAlkVizsg = False
        ' With NEXTDATE empty, nothing stands between the colon and the full stop.
        Assert.Contains("Következő vizsgálat: .", Box(Application.OpenForms.OfType(Of RTFDocument).Last()).Text)
        alk.Close()
    End Sub

    <Fact>
    Public Sub CO38_ExposureSurvey_TheTickedExposureIsSavedWithTheMasterCard()
        Dialogs.Reset()
        Dim co = BeginCO()
        Dim root = COData.Employee(COData.Employer(co, "Gyár Kft."), "Kiss", "Éva", "1980.02.02", "222 222 220")
        Dim master = COData.OpenFor(co, "Btn02", "Kiss", "Törzskarton")
        ' Both are filled inside the dialog handler and asserted only after the dialog has closed.
        Dim surveyed = "", chemical As String() = Nothing
        Dialogs.Answer(Sub(f)
                           surveyed = f.Controls.Find("L_NEV", True).Single().Text
                           CType(f.Controls.Find("EXP2_3", True).Single(), CheckBox).Checked = True
                           Dim bio = CType(f.Controls.Find("CLB_BIOLOGIAI", True).Single(), CheckedListBox)
                           chemical = CType(f.Controls.Find("CLB_KEMIAI", True).Single(), CheckedListBox).Items.Cast(Of String).ToArray()
                           bio.SetItemChecked(bio.Items.IndexOf("Hepatitis B vírus"), True)
                           ' B_OK takes the ticks; the explicit Close then ends the dialog so
                           ' control returns to the master card.
                           Press(f, "B_OK")
                           f.Close()
                       End Sub)
        Press(master, "_EXPFELM")
        ' The survey is kept only once the master card is saved.
        Press(master, "BtnSave")
        Press(master, "_EXPBEJ")                                       ' the exposure report (rtf_expBej)
        Assert.Contains("Munkáltató: Gyár Kft.", Box(Application.OpenForms.OfType(Of RTFDocument).Last()).Text)
        master.Close()
        Assert.Equal("Kiss Éva (1980.02.02)", surveyed)
        Dim xml = App.DBConn.GetDataXML($"Root={root} AND RecordType='DolgExpoz'")
        Assert.Contains("Baleseti veszély", xml)
        Assert.Contains("Tűz- és robbanásveszéllyel járó munka", xml)
        Assert.Contains("Benzol", chemical)
        Assert.Contains("Hepatitis B vírus", xml)
        ' Hepatitis C ticked in place of B (same first five letters) is the one ticked when the survey is reopened.
        Dim ticked As String() = Nothing
        ' The first pass swaps B for C and confirms. The second pass ("") reads the ticks without
        ' changing anything, so after the loop ticked holds what was stored by the first pass.
        For Each tick In {"Hepatitis C vírus", ""}
            master = COData.OpenFor(co, "Btn02", "Kiss", "Törzskarton")
            Dialogs.Answer(Sub(f)
                               Dim bio = CType(f.Controls.Find("CLB_BIOLOGIAI", True).Single(), CheckedListBox)
                               ticked = bio.CheckedItems.Cast(Of String).ToArray()
                               If tick <> "" Then
                                   bio.SetItemChecked(bio.Items.IndexOf("Hepatitis B vírus"), False)
                                   bio.SetItemChecked(bio.Items.IndexOf(tick), True)
                                   Press(f, "B_OK")
                               End If
                               ' With an empty tick, B_OK is never pressed and the dialog is only
                               ' closed.
                               f.Close()
                           End Sub)
            Press(master, "_EXPFELM")
            Press(master, "BtnSave")
            master.Close()
        Next
        Assert.Equal({"Hepatitis C vírus"}, ticked)
    End Sub

    <Fact>
    Public Sub CO30_SaveCards_AChangedMasterCardIsSavedUnderItsEmployee()
        Dialogs.Reset()
        Dim co = BeginCO()
        Dim root = COData.Employee(COData.Employer(co, "Gyár Kft."), "Kiss", "Éva", "1980.02.02", "222 222 220")
        Dim master = COData.OpenFor(co, "Btn02", "Kiss", "Törzskarton")
        Press(master, "BtnEdit")
        master.SetControlValue("SZEMADAT", "CSALADI_NEV", "Kovácsné Kiss")
        master.SetControlValue("ALL_CIM", "HELYSEG", "Szeged")
        Press(master, "BtnSave")
        master.Close()
        ' The SzemAdatok key is rebuilt as "family given (birth)", the same pattern
        ' COData.Employee writes.
        Assert.Equal("Kovácsné Kiss Éva (1980.02.02)", App.DBConn.GetRecordKey(root, "SzemAdatok"))
        Assert.Contains("Szeged", App.DBConn.GetDataXML($"Root={root} AND RecordType='Lakcim' AND RecordKey='Állandó lakcím'"))
        ' Exactly one card row under the root shows the save updated the existing master card
        ' rather than adding one.
        Assert.Equal(1, CInt(App.DBConn.RunScalarQry($"SELECT COUNT(*) FROM Kartonok WHERE Root={root}")))
    End Sub

End Class

''' <summary>Employers and employees as the CO cards store them (the test's input).</summary>
Friend Module COData

    ''' <summary>The employee whom the EESZT stand-in knows in the CO tests (TAJ;name;birth).</summary>
    Friend Const KissEva As String = "222 222 220;Kiss Éva;1980.02.02"

    ''' <summary>An employer's card; it becomes the active employer as the start makes the first one.</summary>
    Friend Function Employer(co As Global.Nucleus.NucleusCO, name As String) As Long
        ' The new record's id serves as both RecordID and Root of the employer's Kartonok row.
        Dim id = App.DBConn.RunSqlAddRecord("Munkaltato", 1, name, 0, 0, $"<Record NEV=""{name}"" />")
        App.DBConn.RunSqlCmd($"INSERT INTO Kartonok (RecordID,Root,Type,DateOpen,ExtraID,Status) VALUES ({id},{id},'Munkáltató','20200101',0,0)")
        ' Makes this the active employer, which the new-employee card reads.
        co.SetActiveMunkaltato(id, name)
        Return id
    End Function

    ''' <summary>An employee of the employer with a master card (the way the new-employee card saves one); returns the root.</summary>
    Friend Function Employee(employer As Long, family As String, given As String, born As String, taj As String) As Long
        Dim db = App.DBConn
        ' The Regiszter record is the employee's root. Every record below is added with it as both
        ' of its parent arguments.
        Dim root = db.RunSqlAddRecord("Regiszter", 1, "00099", 0, 0, "<Record STATUSZ=""Aktív"" />")
        db.RunSqlAddRecord("SzemAdatok", 1, $"{family} {given} ({born})", root, root, $"<Record CSALADI_NEV=""{family}"" KERESZTNEV=""{given}"" SZUL_IDO=""{born}"" NEM=""2 - Nő"" TAJSZAM=""{taj}"" />")
        ' tk is the RecordID under which the master card's Kartonok row is filed.
        Dim tk = db.RunSqlAddRecord("Torzskart", 1, "", root, root, "<Record />")
        db.RunSqlAddRecord("DolgMunkh", 1, "", root, root, "<Record />")
        db.RunSqlAddRecord("Beosztas", 1, "Lakatos", root, root, "<Record BEOSZTAS=""Lakatos"" />")
        db.RunSqlCmd($"INSERT INTO Kartonok (RecordID,Root,Type,DateOpen,ExtraID,Status) VALUES ({tk},{root},'Törzskarton_NO','20200101',{employer},0)")
        db.RunSqlCmd($"INSERT INTO TAJ (TAJ, Root) VALUES ('{taj}', {root})")
        Return root
    End Function

    ''' <summary>Opens the card (title starting with <paramref name="title"/>) of a menu item for the employee chosen in the finder, as a user does.</summary>
    Friend Function OpenFor(co As Global.Nucleus.NucleusCO, item As String, employee As String, title As String) As nedForm
        ' The employee is chosen before the menu click, so the card opens for that person.
        Choose(employee)
        Click(co.MainMenu, item)
        Return OpenCard(title)
    End Function

    ''' <summary>The text of an element of the report window whose title holds the text, whose print button prints the <paramref name="texts"/>; the window is closed.</summary>
    Friend Function Printed(title As String, element As String, ParamArray texts() As String) As String
        ' Last picks the most recently opened report window whose title holds the text.
        Dim rep = Application.OpenForms.OfType(Of telroZo.Common.nedReports.nedReportForm).Last(Function(f) f.Text.Contains(title))
        Dim text = rep.GetReportElement(element).Text
        ' The element's text is read before printing, and the window is closed only after the PDF
        ' check.
        PrintedPdf(PrintOut(rep), texts)
        rep.Close()
        Return text
    End Function

End Module
