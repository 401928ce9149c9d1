''' <summary>
''' GP jobs behind the licence gate that keep a journal or list of the practice: indicators,
''' infectious-disease reports, the practice community's activities and the calendars.
''' </summary>
Public Class GPCareJournalTests

    <Fact>
    Public Sub GP12_Indicators_ShowEachPatientsIndicators()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Dim card = NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
        card.Close()
        NewPatient(gp, "Teszt", "Tamás", "1980.02.02", "1 - Férfi", "333 333 330").Close()
        ' The direct DIAG row gives only Mária a diabetes diagnosis (E1190). Tamás stays out of
        ' every target group, which is why the expected rows hold only her.
        App.DBConn.DBClient.RunParametricSql("INSERT INTO DIAG (PID, DGT, BNO, BNT, DTM, RCR, RCH) VALUES (@P, 'K', 'E1190', 'Diabetes', '2020.01.01', @Now, @Now)", "@P", card.ExtraID, "@Now", Date.Now)
        ' Labs loaded after the start, then the start's refresh: the diabetic's HgbA1c is done; Tamás is in no target group.
        Dim file = Path.Combine(App.AppDataFolder, "leletek.txt")
        ' Each result line is TAJ without spaces;date;test;value;unit, dated today. Only Mária's
        ' TAJ is paired with HgbA1c.
        IO.File.WriteAllLines(file, {$"111111110;{Today:yyyy.MM.dd};HgbA1c;6.1;%", $"333333330;{Today:yyyy.MM.dd};Húgysav;300;umol/l"})
        GPAdminOutsideTests.LoadResultFile(gp, file)
        Run(gp, "Maintenance2")
        Dim rows As New List(Of String)
        Dialogs.Answer(Sub(f)
                           Activate(f)
                           ' The list is found by name with a recursive search, because
                           ' IndikatorList can sit inside nested containers.
                           For Each it As ListViewItem In CType(f.Controls.Find("IndikatorList", True).Single(), ListView).Items
                               rows.Add(String.Join("|", it.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(s) s.Text)))
                           Next
                           f.Close()
                       End Sub)
        Click(gp.MainMenu, "Btn0106")
        ' Influenza, mammography, CV, (two hidden), creatinine, lipid, uric acid, ischaemia, HgbA1c, microalbumin.
        Assert.Equal({"Minta Mária (1950.01.01)|111 111 110|!||!||||!|!||+|!"}, rows)
        Dim hdr = SheetFor(gp, "Btn03").FindPanel("VLapHDR")
        ' The visit sheet's header shows the same indicators as colours: IN01 red and IN10 green.
        Assert.Equal({Drawing.Color.Red, Drawing.Color.Green}, {hdr.GetControl("IN01").BackColor, hdr.GetControl("IN10").BackColor})
    End Sub

    <Fact>
    Public Sub GP14_InfectiousDiseaseReport_BuildsTheReportsDocument()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Dim root = NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110").ExtraID
        Dim listed As String = ""
        Dialogs.Answer(Sub(f)
                           Dim bno = f.Controls.OfType(Of FlowLayoutPanel)().SelectMany(Function(p) p.Controls.OfType(Of TextBox)()).Single()
                           ' The BNO is set in the handler, and the buttons are pressed later on
                           ' the form's thread, so the first Beküldés runs with this rejected
                           ' code.
                           bno.Text = "A0860"                         ' a code the shipped BNO list does not hold
                           f.BeginInvoke(Sub()
                                             ButtonOf(f, "Új bejelentés").PerformClick()
                                             ButtonOf(f, "Beküldés").PerformClick()
                                             bno.Text = "A0800"
                                             ButtonOf(f, "Beküldés").PerformClick()
                                             ' Only the first row is read, so a single report must
                                             ' be listed after both sends.
                                             listed = String.Join("|", f.Controls.OfType(Of ListView)().Single().Items(0).SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(s) s.Text))
                                             f.Close()
                                         End Sub)
                       End Sub)
        Dialogs.Answer(DialogResult.OK)                               ' the patient search
        Click(gp.MainMenu, "Btn0105")
        Assert.Contains(Dialogs.Messages, Function(m) m.EndsWith("Adja meg a fertőző betegség érvényes BNO kódját!"))
        ' The row reads date|name|TAJ|BNO|12345|Beküldetlen: the report is saved under today's
        ' date with the valid code and the session's doctor number, still unsent.
        Assert.Equal($"{Today:yyyy.MM.dd}|Minta Mária|111 111 110|A0800|12345|Beküldetlen", listed)
        Dim doc = App.DBConn.GetDataXML("RecordType='EESZTDoc' AND RecordKey='FertozoJelentes'")
        Assert.Equal("111 111 110", XElement.Parse(doc).Element("Beteg").@TAJ)
        ' The EESZTDoc Data record hangs under the patient's card: its Root equals that patient's
        ' root.
        Assert.Equal(root, CLng(App.DBConn.RunScalarQry("SELECT Root FROM Data WHERE RecordType='EESZTDoc'")))
    End Sub

    <Fact>
    Public Sub GP15_PracticeCommunity_ListsThePatientsSeen()
        Dialogs.Reset()
        Dim gp = BeginGP()
        ' The practice community identifier is set before the visits are saved.
        App.SzolgaltatoAdatok.PKAzon = "PK0001"
        For Each p In {("Minta", "Mária", "111 111 110"), ("Teszt", "Tamás", "333 333 330")}
            Dim card = NewPatient(gp, p.Item1, p.Item2, "1950.01.01", "2 - Nő", p.Item3)
            ' One visit sheet is saved for each patient; each saved sheet is what makes the
            ' patient appear in the community journal.
            Press(card, "UjVizsgalat")
            Dim sheet = Application.OpenForms.OfType(Of nedForm)().Last()
            Press(sheet, "BtnSave")
            sheet.Close()
            card.Close()
        Next
        Click(gp.MainMenu, "Btn0109")
        Dim journal = CType(App.AppForms.Praxiskoz, Naplo)
        Assert.Equal({"Minta Mária", "Teszt Tamás"}, journal.GridData.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Név"))))
        ' Every row carries the doctor number 12345, which the session behind BeginGP is expected
        ' to provide.
        Assert.All(journal.GridData.Rows.Cast(Of DataRow)(), Sub(r) Assert.Equal("12345", CStr(r("Orvos"))))
        journal.Close()
    End Sub

    <Fact>
    Public Sub GP20_Calendar_KeepsTheDaysEventAndThePatientsOwn()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Dim card = NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
        ' The practice calendar: a new event of the day, and the day's traffic log.
        Click(gp.MainMenu, "Btn07")
        Dim cal = Application.OpenForms.OfType(Of NaptarForm)().Last()
        ButtonOf(cal, "Új esemény").Parent.Controls.OfType(Of TextBox)().Single().Text = "Team meeting"
        ButtonOf(cal, "Új esemény").PerformClick()
        ' The first ListView holds the day's events, with the text in column 2. The second holds
        ' the traffic log, where the card opened above appears as name with birth date.
        Dim views = All(cal).OfType(Of ListView)().ToList()
        Assert.Equal("Team meeting", views(0).Items(0).SubItems(2).Text)
        Assert.Equal("Minta Mária (1950.01.01)", views(1).Items(0).Text)
        cal.Close()
        ' Another patient's card, opened and closed meanwhile, takes its eProfile browser with it.
        NewPatient(gp, "Teszt", "Tamás", "1960.02.02", "1 - Férfi", "333 333 330").Close()
        ' The patient's own calendar from the master card (its dialog disables the card and its browser).
        Dim patientEvents As New List(Of String)
        Dialogs.Answer(Sub(f)
                           ButtonOf(f, "Új esemény").Parent.Controls.OfType(Of TextBox)().Single().Text = "Kontroll"
                           ButtonOf(f, "Új esemény").PerformClick()
                           patientEvents.AddRange(f.Controls.OfType(Of ListView)().Single().Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(1).Text))
                           ButtonOf(f, "Bezár").PerformClick()
                       End Sub)
        Press(card, "BetegNaptar")
        ' Only "Kontroll" is listed, so the practice event "Team meeting" does not show in the
        ' patient's own calendar.
        Assert.Equal({"Kontroll"}, patientEvents)
        card.Close()
    End Sub

    <Fact>
    Public Sub GP16_CoVidFollowUp_ListsTheCasesAndWritesAStatusSheet()
        Dialogs.Reset()
        ' BeginGP runs the lambda so that ProgramOptions holds "C" when the menu is built; without
        ' it, Btn0310 has nothing to open.
        Dim gp = BeginGP(Sub() App.ProgramOptions = "C")             ' the licence's option C: the CoVid functions
        ' Two CoVid cases recorded on the patients' visit sheets ("CoVid (gyanú)").
        For Each p In {("Minta", "Mária", "111 111 110", "U0710"), ("Teszt", "Tamás", "333 333 330", "U0720")}
            Dim card = NewPatient(gp, p.Item1, p.Item2, "1950.01.01", "2 - Nő", p.Item3)
            Press(card, "UjVizsgalat")
            Dim sheet = Application.OpenForms.OfType(Of nedForm)().Last()
            Press(sheet, "CoVidKat")
            ' The case date and its BNO (U0710 or U0720) are set on the CoVidRec panel that the
            ' CoVidKat button is expected to show.
            sheet.SetControlValue("CoVidRec", "DATUM", Today.ToString("yyyy.MM.dd"))
            sheet.FindPanel("CoVidRec").SetComboValue("BNO", p.Item4)
            Press(sheet, "BtnSave")
            sheet.Close()
            card.Close()
        Next
        Click(gp.MainMenu, "Btn0310")
        Dim journal = CType(App.AppForms.CoVidGond, Naplo)
        ' The journal's row order is not fixed by the test, so the names are sorted before
        ' comparing.
        Assert.Equal({"Minta Mária", "Teszt Tamás"}, journal.GridData.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Név"))).OrderBy(Function(n) n))
        Dim row = journal.Grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells("Név").Value) = "Teszt Tamás")
        journal.Grid.CurrentCell = row.Cells("Név")
        ButtonOf(journal, "Új státuszlap").PerformClick()
        Dim doc = Application.OpenForms.OfType(Of RTFDocument)().Last()
        Assert.Contains("Név: Teszt Tamás", PlainText(doc.Rtf))
        ' The new status sheet hangs under the patient's last CoVid case, found by the hidden
        ' _Root cell of the selected row.
        Assert.Equal(App.GetLastCoVidCase(row.Cells("_Root").Value), doc.ParentID)
        doc.Close()
        journal.Close()
    End Sub

End Class
