' Runs the on-call main menu's jobs one by one. Every test starts with Sheets.Begin and, where the
' job needs data, first saves visit sheets through NewSheet or SavedSheet. Most tests then click a
' menu button by its control name and check what it left behind: an open window, database rows, a
' written file, or the texts gathered in Dialogs.Messages. A window that waits for an answer gets
' a callback set with Dialogs.Answer before the click; where a button must be pressed only after
' the window is fully shown, the callback posts it with BeginInvoke. Some tests change
' application-wide values (the provider identifier, AskOnSave, the front-end) that the program
' keeps while it runs.
Imports Nucleus
Imports Sheets = NucleusGP.Tests.UGYSheetTests

''' <summary>
''' The on-call jobs of the main menu (UGY 11-25) behind the licence gate, each from its menu item.
''' </summary>
Public Class UGYMenuTests

    <Fact>
    Public Sub UGY15_CallLog_CallsAreLoggedAndListedAndAnEmptyOneIsRefused()
        Dim ugy = Sheets.Begin()
        ' Btn04 opens the call log window as a non-modal form, so it is looked up among the open
        ' forms.
        Click(ugy.MainMenu, "Btn04")
        Dim log = Application.OpenForms.OfType(Of CallLog)().Single()
        Dim p = log.Controls.OfType(Of nedFormPanel)().Single()
        ' Saving with nothing filled in must give exactly the one missing-data message, compared
        ' against the whole message list.
        Press(log, "_SAVE")
        Assert.Equal({"Hívásnapló: Nincs minden kötelező adat kitöltve. Kérem pótolja, majd próbálja újra!"}, Dialogs.Messages)
        For Each c In {("Minta Mária", "Magas láz"), ("Kovács Béla", "Mellkasi fájdalom")}
            p.SetControlValue("HIVO", c.Item1)
            p.SetControlValue("TELEFON", "+36 1 234 5678")
            p.SetControlValue("PANASZ", c.Item2)
            ' Each round sets caller, phone and complaint again, which relies on the form being
            ' cleared after every save.
            Press(log, "_SAVE")
        Next
        Dim calls = log.Controls.OfType(Of ListView)().Single().Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(1).Text)
        ' The newest call is listed first: the second call saved is at the top.
        Assert.Equal({"Kovács Béla (+36 1 234 5678): Mellkasi fájdalom", "Minta Mária (+36 1 234 5678): Magas láz"}, calls)
        ' An empty caller field after the loop shows the form was cleared after the last save.
        Assert.Equal("", p.GetControlValue("HIVO"))
        log.Close()
    End Sub

    <Fact>
    Public Sub UGY19_DorStatement_OpensWithTheDoctorFilledIn()
        Dim ugy = Sheets.Begin()
        ' TDBtn2 opens the statement as a document window, with the signed-in doctor's name and
        ' stamp number already in its text.
        Click(ugy.MainMenu, "TDBtn2")
        Dim doc = Application.OpenForms.OfType(Of RTFDocument)().Single()
        Dim text = Box(doc).Text
        Assert.Contains("Orvos: Dr. Teszt Elek, pecsétszám: 12345", text)
        Assert.Equal("DÖR rendelkezések felülbírálása nyilatkozat", doc.Title)
    End Sub

    ''' <summary>The text of the document window with that title, shown now.</summary>
    Friend Shared Function DocumentText(titleStart As String) As String
        ' Single fails when no open document window's title starts that way, or when more than one
        ' does.
        Dim doc = Application.OpenForms.OfType(Of RTFDocument)().Single(Function(d) d.Title.StartsWith(titleStart))
        Return Box(doc).Text
    End Function

    <Fact>
    Public Sub UGY13_Statistics_VisitsPerTownFromTheMenu()
        Dim ugy = Sheets.Begin()
        ' Two sheets in Pécs and one in Szeged, so the statistics should count two and one.
        For Each p In {("111 111 110", "Minta", "Szeged"), ("123 456 788", "Kovács", "Pécs"), ("888 888 880", "Nagy", "Pécs")}
            Dim f = Sheets.NewSheet(ugy, p.Item1, p.Item2, "Anna", "1950.01.01")
            f.FindPanel("CIM").SetControlValue("HELYSEG", p.Item3)
            Press(f, "BtnSave")
        Next
        Dim text As String = Nothing
        Dialogs.Answer(Sub(w)
                           Find(Of RadioButton)(w, "RB_FORG2").Checked = True
                           Find(Of DateTimePicker)(w, "TO_FORG2").Value = Today
                           Find(Of Button)(w, "OK_Button").PerformClick()
                           ' The document is read inside the answer, while the dialog that made it
                           ' is still open.
                           text = DocumentText("Esetszámok")
                           w.Close()
                       End Sub)
        Click(ugy.MainMenu, "Btn0104")
        ' The regex allows any whitespace between the columns; the last two numbers of each town's
        ' row are expected to hold its sheet count.
        Assert.Matches("Pécs\s+0\s+2\s+2", text)
        Assert.Matches("Szeged\s+0\s+1\s+1", text)
    End Sub

    <Fact>
    Public Sub UGY14_Reports_MonthlyOnCallReportIsWritten()
        Dim ugy = Sheets.Begin()
        ' The NEAK files are named from the provider's nine-character identifier.
        App.SzolgaltatoAdatok.Azonosito = "112233445"
        For Each p In {("111 111 110", "Minta"), ("123 456 788", "Kovács"), ("", "Svensson")}
            Dim f = Sheets.NewSheet(ugy, p.Item1, p.Item2, "Anna", "1950.01.01")
            ' The third patient has no TAJ, so a different identifier type and the passport number
            ' are set instead.
            If p.Item1 = "" Then f.FindPanel("SZEMADATOK").SetComboValue("SZEM_AZON", "3") : f.SetControlValue("SZEMADATOK", "AZON_SZ", "BK4729183 (HUN)")
            f.FindPanel("BETEGFORGNAPLO").SetControlValue("ELL_OK", "2")
            f.FindPanel("BETEGFORGNAPLO").SetControlValue("ELL_HELY", "2 - A beteg lakásán")
            Press(f, "BtnSave")
        Next
        Dim folder = IO.Path.Combine(App.AppDataFolder, "jelentes")
        MonthsReport(ugy.MainMenu, folder, "B300JEL", "B300TOLEV", "B300TOLHO")
        ' The extension is the last digit of the year followed by the two-digit month.
        Dim file = IO.Path.Combine(folder, "U0113445." & Today.ToString("yyyy").Substring(3) & Today.ToString("MM"))
        Assert.True(IO.File.Exists(file), String.Join("|", Dialogs.Messages))
        ' The report is written in code page 852, so it is read back the same way.
        Dim lines = IO.File.ReadAllLines(file, Text.Encoding.GetEncoding(852))
        ' A visit line: the log number, the doctor, the TAJ, … the place and the reason of care.
        Assert.Equal(3, lines.Count(Function(l) l.StartsWith("U_100 ")))
        Assert.Contains(lines, Function(l) l.Contains("BK4729183") AndAlso l.Contains("Svensson Anna"))     ' a passport without a TAJ
        ' The doctor's stamp number 12345 comes straight before the TAJ digits, with no spaces.
        ' The visit date is followed by two 2s, the values set for ELL_OK and ELL_HELY.
        Assert.Contains(lines, Function(l) l.Contains("12345111111110") AndAlso l.Contains("Minta Anna") AndAlso l.Contains(Today.ToString("yyyyMMdd") & "22"))
        Assert.Contains("Jelentések: A havi ügyeleti jelentés elkészült.", Dialogs.Messages)
    End Sub

    <Fact>
    Public Sub UGY20_TajChecks_SavedSheetIsCheckedAndTheChecksCanBeSuspended()
        Dim ugy = Sheets.Begin()
        ' The NEAK service is started with one TAJ record, and the program is pointed at it
        ' through the three Ojote settings.
        Using neak As New NEAKService.NEAKService(0, "OBVN-12345USER", "titok", {"111 111 110;Z;1"})
            App.DBConn.SetConfig("OjoteURL", neak.Url)
            App.DBConn.SetConfig("OjoteUSR", neak.User)
            App.DBConn.SetConfig("OjotePWD", neak.Password)
            ' Saving the sheet checks the patient's entitlement; the answer shows on the sheet.
            Dim f = Sheets.SavedSheet(ugy)
            Dim label = f.FindPanel("BETEGFORGNAPLO").GetControl("_TAJELL")
            ' The entitlement answer comes in later, so the label is polled; on failure its actual
            ' text is shown.
            Assert.True(Dialogs.WaitFor(Function() label.Text = "Biztosítási jogviszony rendben"), label.Text)
            ' The answer is also stored: the TAJ row is marked valid.
            Assert.Equal(1, CInt(App.DBConn.RunScalarQry("SELECT Valid FROM TAJ WHERE TAJ='111 111 110'")))
            ' Suspended, the checks wait; the console shows them.
            Click(ugy.MainMenu, "TAJELL_OFF")
            ' After TAJELL_OFF the console reports itself suspended, and its list must show the
            ' suspension line.
            Assert.True(App.AppForms.TAJKonzol.Suspended)
            Click(ugy.MainMenu, "TAJELL_STATUS")
            Dim console = CType(App.AppForms.TAJKonzol, Form)
            Assert.True(console.Visible)
            Dim lines = console.Controls.OfType(Of ListView)().Single().Items.Cast(Of ListViewItem)().Select(Function(i) String.Join(" ", i.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(c) c.Text))).ToList()
            Assert.Contains(lines, Function(l) l.Contains("A TAJ ellenőrzés felfüggesztve."))
            ' The console is hidden, not closed, which matches how TAJELL_STATUS shows it.
            console.Hide()
        End Using
    End Sub

    <Fact>
    Public Sub UGY16_DrugSearch_FindsTheDrugsByName()
        Dim ugy = Sheets.Begin()
        ' The search needs the drug database shipped with this update file.
        TakeOverUpdates("Nucleus.UGY.update.xml")                     ' the drug database the update site ships
        Click(ugy.MainMenu, "Btn0601")
        Dim finder = Application.OpenForms.OfType(Of telroZo.Nucleus.nedRecept.GyogyszerKereso)().Single()
        finder.Controls.OfType(Of Panel)().Single().Controls.OfType(Of TextBox)().Single().Text = "no-spa"
        PressCaption(finder, "Keresés")
        Dim found = finder.Controls.OfType(Of ListView)().Single().Items.Cast(Of ListViewItem)()
        ' Both products whose name holds "no-spa" are found, in this order; column 1 holds the
        ' name.
        Assert.Equal({"NO-SPA 40 MG TABLETTA", "NO-SPA FORTE 80 MG TABLETTA"}, found.Select(Function(i) i.SubItems(1).Text))
        ' The first result's item text is the code that Prescribe takes.
        Dim ttt = found.First().Text
        finder.Close()
        ' The drug found is prescribed on a visit sheet.
        Dim f = Sheets.SavedSheet(ugy)
        Sheets.Prescribe(f, ttt)
        ' The prescription row of the sheet leads to the record that must hold the drug's name.
        Assert.Contains("NO-SPA 40 MG TABLETTA", App.DBConn.GetDataXML("ID=" & CLng(App.DBConn.RunScalarQry($"SELECT RecordID FROM Receptek WHERE Parent={f.RecID}"))))
    End Sub

    <Fact>
    Public Sub UGY18_Calendar_ShowsTheDaysVisitsAndTakesAnEvent()
        Dim ugy = Sheets.Begin()
        Sheets.SavedSheet(ugy).Close()
        Press(Sheets.NewSheet(ugy, "123 456 788", "Kovács", "Béla", "1960.02.02"), "BtnSave")
        Click(ugy.MainMenu, "Btn07")
        Dim cal = CType(App.AppForms.Naptar, Form)
        Dim views = All(cal).OfType(Of ListView)().ToList()
        ' The second list view shows the day's visits in the order they were saved.
        Assert.Equal({"Minta Mária (1950.01.01)", "Kovács Béla (1960.02.02)"}, views(1).Items.Cast(Of ListViewItem)().Select(Function(i) i.Text))
        All(cal).OfType(Of FlowLayoutPanel)().Single().Controls.OfType(Of TextBox)().Single().Text = "Ügyeleti megbeszélés"
        PressCaption(cal, "Új esemény")
        ' The first list view holds the events; the new one is the only row, with its text in
        ' column 2.
        Assert.Equal("Ügyeleti megbeszélés", views(0).Items.Cast(Of ListViewItem)().Single().SubItems(2).Text)
        cal.Close()
        ' Closing the calendar clears its entry in App.AppForms.
        Assert.Null(App.AppForms.Naptar)
    End Sub

    <Fact>
    Public Sub UGY21_FullBackup_CopiesTheDatabase()
        Dim ugy = Sheets.Begin()
        Sheets.SavedSheet(ugy).Close()
        ' Yes answers the confirmation the backup asks before it starts.
        Dialogs.Answer(DialogResult.Yes)
        Click(ugy.MainMenu, "Btn13")
        Assert.Contains("Biztonsági mentés: Biztos, hogy elvégzi a teljes biztonsági mentést?", Dialogs.Messages)
        Assert.Contains("Biztonsági mentés: A biztonsági mentés elkészült.", Dialogs.Messages)
        ' The date of the last backup is stored in yyyy.MM.dd form.
        Assert.Equal(Today.ToString("yyyy.MM.dd"), App.DBConn.GetConfig("LastBackup"))
        ' Exactly one copy of the database file must be in the Backup folder, and it must not be
        ' empty.
        Dim copy = IO.Directory.GetFiles(IO.Path.Combine(App.AppDataFolder, "Backup"), "praxis.sdf.*.backup").Single()
        Assert.True(New IO.FileInfo(copy).Length > 0)
    End Sub

    <Fact>
    Public Sub UGY22_Settings_SavesTheProviderDataAndTheUsers()
        Dim ugy = Sheets.Begin()
        Dim listed As String() = Nothing
        Dialogs.Answer(Sub(f)
                           Find(Of TextBox)(f, "SzolgTelefon").Text = "06-1-234-5678"
                           Find(Of CheckBox)(f, "CB_AskOnSave").Checked = True
                           ' The users page: a doctor and a nurse are added, the nurse removed again.
                           Find(Of TextBox)(f, "UserName").Text = "Dr. Ügyeletes Ödön"
                           Find(Of TextBox)(f, "UserStamp").Text = "54321"
                           Press(f, "B_AddDoctor")
                           Find(Of TextBox)(f, "UserName").Text = "Nővér Nóra"
                           Press(f, "B_AddNurse")
                           Dim users = Find(Of ListBox)(f, "Users")
                           ' The list is read before the nurse is removed, so both users show; the
                           ' doctor is listed with the stamp number in front.
                           listed = users.Items.Cast(Of String)().ToArray()
                           users.SelectedItem = "Nővér Nóra"
                           Press(f, "B_RemoveUser")
                           ' OK is posted to run after this callback returns, once the dialog is
                           ' fully shown.
                           f.BeginInvoke(Sub() Find(Of Button)(f, "OK_Button").PerformClick())
                       End Sub)
        Click(ugy.MainMenu, "Setup")
        Assert.True(App.AppConfig.AskOnSave)
        Assert.Contains("06-1-234-5678", App.DBConn.GetSzolgXml(0))
        ' No message appears: saving the settings raised neither an error nor a question.
        Assert.Empty(Dialogs.Messages)
        Assert.Equal({"54321 - Dr. Ügyeletes Ödön", "Nővér Nóra"}, listed)
        ' Only the doctor is stored after OK, so the removal of the nurse was saved as well.
        Assert.Equal({"54321 - Dr. Ügyeletes Ödön"}, App.DBConn.RunSqlToList("SELECT RecordKey FROM Data WHERE (RecordType='Orvos' AND Version=2) OR RecordType='Nover'"))
        ' The value this test changed is set back, since AskOnSave stays in the running
        ' application.
        App.AppConfig.AskOnSave = False
    End Sub

    <Fact>
    Public Sub UGY23_Corrections_BirthDateIsCorrectedByTaj()
        ' No menu of the first commit opens the on-call corrections: the controller's own member runs.
        Dim ugy = Sheets.Begin()
        ' A sheet for the same TAJ, with a birth date one year later than the one the correction
        ' writes.
        Press(Sheets.NewSheet(ugy, "111 111 110", "Minta", "Mária", "1951.01.01"), "BtnSave")
        ' Three answers, in the order the windows open: the OPT1 option, the form with the TAJ and
        ' the right birth date, then Yes on the confirmation.
        Dialogs.Answer(Sub(f) Find(Of Button)(f, "OPT1").PerformClick())
        Dialogs.Answer(Sub(f)
                           Dim p = f.Controls.OfType(Of nedFormPanel)().Single()
                           p.SetControlValue("TAJSZAM", "111 111 110")
                           p.SetControlValue("SZUL_IDO", "1950.01.01")
                           f.DialogResult = DialogResult.OK
                       End Sub)
        Dialogs.Answer(DialogResult.Yes)
        ugy.UserKorrekciok()
        Assert.Contains(Dialogs.Messages, Function(m) m.StartsWith("TAJ - szül.idő változtatás: Paciens neve: Minta Mária"))
        ' Only one TAJ row exists, so its Root is that patient's record.
        Dim patient = CLng(App.DBConn.RunScalarQry("SELECT Root FROM TAJ"))
        ' The corrected birth date must show both in the record key and in the record's data.
        Assert.Equal("Minta Mária (1950.01.01)", App.DBConn.GetRecordKey(patient))
        Assert.Contains("SZUL_IDO=""1950.01.01""", App.DBConn.GetDataXML(patient))
    End Sub

    <Fact>
    Public Sub UGY24_AboutHelpAndReleaseNotes_ShowTheirPages()
        Dim ugy = Sheets.Begin()
        Dim pages As New List(Of String)
        ' This answer serves the about window opened by Btn14; each page is kept as its title and
        ' label texts.
        Dialogs.Answer(Sub(f)
                           pages.Add(f.Text & "|" & String.Join("|", f.Controls.OfType(Of Label)().Select(Function(l) l.Text)))
                           f.Close()
                       End Sub)
        Click(ugy.MainMenu, "Btn14")
        ' The help and release notes are opened while a local web site serves the site folder on
        ' port 18080.
        Using site As New WebSite.WebSite(18080, IO.Path.Combine(AppContext.BaseDirectory, "site"))
            ' The help opens beside the program, the release notes as a dialog.
            Click(ugy.MainMenu, "Help")
            Dim help = Application.OpenForms.Cast(Of Form)().Single(Function(f) f.Controls.Find("HelpText", True).Any())
            pages.Add(help.Text & ": " & Find(Of RichTextBox)(help, "HelpText").Text)
            help.Close()
            Dialogs.Answer(Sub(f)
                               pages.Add(f.Text & ": " & Find(Of RichTextBox)(f, "HelpText").Text)
                               f.Close()
                           End Sub)
            Click(ugy.MainMenu, "VerInfo")
        End Using
        ' The pages are kept in the order they were opened: about, help, then release notes.
        Assert.StartsWith("Névjegy", pages(0))
        Assert.Contains("EESZT modul:", pages(0))
        Assert.Matches("(?s)^Nucleus felhasználói segédlet - On-line segítség: .*Nucleus Kommunikátor", pages(1))
        Assert.Matches("(?s)^Változások a Nucleus GP \(Ügyelet\) programban - 1.0.0.0: ", pages(2))
    End Sub

    <Fact>
    Public Sub UGY25_Exit_AsksAndWarnsOfUnsavedDocuments()
        Dim ugy = Sheets.Begin()
        ' No on the first question must leave the program running.
        Dialogs.Answer(DialogResult.No)
        Click(ugy.MainMenu, "Exit")
        ' A changed document open: the question says it closes without saving.
        Sheets.SavedSheet(ugy).Close()
        ' Two answers for Btn05: the OrvosiIgazolas template, then the patient finder, given
        ' "minta".
        Dialogs.Answer(Sub(w) Sheets.ChooseTemplate(w, "OrvosiIgazolas"))
        Dialogs.Answer(Sub(w)
                           w.Controls.OfType(Of TextBox)().Single().Text = "minta"
                           w.DialogResult = DialogResult.OK
                       End Sub)
        Click(ugy.MainMenu, "Btn05")
        ' With a changed document open, the exit question becomes the stronger one, and No is
        ' given again.
        Dialogs.Answer(DialogResult.No)
        Click(ugy.MainMenu, "Exit")
        ' Only the exit messages are compared: the plain question first, then the one that warns
        ' of closing without saving.
        Assert.Equal({"Kilépés a programból: Biztos, hogy ki akar lépni a programból?",
                      "Kilépés a programból: Biztos, hogy mentés nélkül bezár minden ablakot, és kilép a programból?"}, Dialogs.Messages.Where(Function(m) m.StartsWith("Kilépés")))
        Assert.True(ugy.MainMenu.Visible)
    End Sub

End Class
