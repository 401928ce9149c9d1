' Tests the GP main-menu items that open a window of their own. Each test starts from
' Dialogs.Reset and a fresh BeginGP. Every answer to a modal window is queued with Dialogs.Answer
' before the Click that shows it. Work that must wait until the window is on screen is deferred
' with BeginInvoke or Later. The tests then check what the window produced: the text of the RTF
' documents it opened, database rows and config values, files on disk, or the messages a local
' eJelentés or mail server received. Those servers live inside Using blocks, so they are disposed
' even when an assertion fails.
Imports Nucleus

''' <summary>
''' GP jobs behind the licence gate that work in a window of their own, opened from the main
''' menu: the cooperating doctor (8), statistics (10) and the OSAP 1021 counts (11), the NEAK
''' reports and their eJelentés upload (13), the drug finder (18), the full backup (22), the sync
''' with the main system (23) and the circular e-mail (24).
''' </summary>
Public Class GPCareWindowsTests

    <Fact>
    Public Sub GP08_CooperatingDoctor_IsTheOneTheNurseWorksFor()
        Dialogs.Reset()
        Dim gp = BeginGP()
        ' With a nurse logged in, the DOCSL item offers the doctor the nurse works for as button
        ' OPT1. Its caption is kept for the assertion, and clicking it is what sets
        ' RepresentedOrvos.
        LoginNurse(gp, "Nővér Nóra")
        Dim offered As String = Nothing
        ' The callback receives the window opened by the Click below, so it has to be queued
        ' first.
        Dialogs.Answer(Sub(f)
                           Dim b = f.Controls.Find("OPT1", True).OfType(Of Button)().Single()
                           offered = b.Text
                           b.PerformClick()
                       End Sub)
        Click(gp.MainMenu, "DOCSL")
        Assert.Equal(Doctor, offered)
        Assert.Equal("12345", App.LoggedInUser.RepresentedOrvos)
    End Sub

    <Fact>
    Public Sub GP10_Statistics_CountThePatientsOfThePractice()
        Dialogs.Reset()
        Dim gp = BeginGP()
        NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110").Close()
        NewPatient(gp, "Teszt", "Tamás", "1990.02.02", "1 - Férfi", "333 333 330").Close()
        ' This week's visits: influenza (J1010) and a tumour (C5040) taken into care and among the chronic diseases, and a cold (J0690).
        For Each v In {New String() {"Minta", "J1010", "Influenza", "C5040", "Emlődaganat"}, New String() {"Teszt", "J0690", "Akut felső légúti fertőzés"}}
            Dialogs.Answer(Sub(f)
                               f.Controls.OfType(Of TextBox)().First().Text = v(0)
                               f.DialogResult = DialogResult.OK
                           End Sub)
            Click(gp.MainMenu, "Btn03")
            Dim sheet = Application.OpenForms.OfType(Of nedForm)().Last(Function(f) f.RootPanel = "BETEGFORGNAPLO")
            sheet.FindPanel("BETEGFORGNAPLO").SetComboValue("ELL_OK", "0")
            For i = 1 To v.Length - 1 Step 2
                ' The row's columns are an empty first cell, the text and the code. Selecting it
                ' is what the chronic-disease and care buttons below work on.
                sheet.FindPanel("ORVOSIVELEMENY").FindListView("DIAGNOZIS").Items.Add(New ListViewItem({"", v(i + 1), v(i)})).Selected = True
            Next
            ' Only the first patient has two diagnoses. Only that visit answers Yes to the chronic
            ' question and sets GOND_KOD to 1 in the care dialog, giving the C5040 counts expected
            ' in docs(5) to docs(7).
            If v.Length > 3 Then
                Dialogs.Answer(DialogResult.Yes)      ' among the chronic diseases?
                Press(sheet, "KronikusFelv")
                Dialogs.Answer(Sub(f)
                                   f.Controls.OfType(Of nedFormPanel)().Single().SetControlValue("GOND_KOD", "1")
                                   PressCaption(f, "OK")
                               End Sub)
                Press(sheet, "GondozasbaVetel")
            End If
            Press(sheet, "BtnSave")
            sheet.Close()
        Next
        ' (DayOfWeek + 6) Mod 7 maps Monday to 0 and Sunday to 6. On a Sunday this gives Today −
        ' 3, and on a Monday it gives Today + 3. The week number below is then (DayOfYear − 1) \ 7
        ' + 1. For example, a Thursday on 15 January gives 14 \ 7 + 1 = 3, formatted as "03".
        Dim thursday = Today.AddDays(3 - (CInt(Today.DayOfWeek) + 6) Mod 7)      ' the ISO week's Thursday: its year and week
        ' Without a diary entry the monthly nurse report would have nothing to count, and docs(1)
        ' expects one patient.
        Dim nurse = SheetFor(gp, "NEWNN", "NOVERNAPLO")                ' a nurse diary entry for the monthly nurse report
        nurse.FindPanel("NOVERNAPLO").SetComboValue("ELL_TIP", "K")
        Press(nurse, "BtnSave")
        nurse.Close()
        Dim window As Form = Nothing
        Dim docs As New List(Of String)
        ' nf is reused to reach the non-public BeginEdit of nedListView and OnKeyDown of Control
        ' through reflection.
        Dim ownGroups As Boolean, nf = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        ' Each statistic chosen with its period (control, text …) writes its document.
        Dim report = Sub(f As Form, choice As String, period As String())
                         CType(f.Controls.Find(choice, True).Single(), RadioButton).Checked = True
                         For i = 0 To period.Length - 1 Step 2
                             f.Controls.Find(period(i), True).Single().Text = period(i + 1)
                         Next
                         CType(f.Controls.Find("OK_Button", True).Single(), Button).PerformClick()
                         Dim doc = Application.OpenForms.OfType(Of RTFDocument)().Last()
                         docs.Add(PlainText(doc.Rtf))
                         doc.Close()
                     End Sub
        Dialogs.Answer(Sub(f)
                           window = f
                           report(f, "RB_KARTYASZAM", {})
                           report(f, "RB_ANAPLO", {"ANAPL_EV", Today.Year.ToString(), "ANAPL_HO", Today.ToString("MM")})
                           report(f, "RB_SZURELO", {"SZ_EV", "2000", "SZ_HO", "2"})
                           report(f, "RB_OltasIgeny", {"OLIG_EV", "2020", "OLIG_NEV", "1"})
                           report(f, "RB_InfluHeti", {"INFL_EV", thursday.Year.ToString(), "INFL_HET", ((thursday.DayOfYear - 1) \ 7 + 1).ToString("00")})
                           report(f, "RB_Daganat", {})
                           report(f, "RB_InfluInf", {})
                           ' The BNO statistic's settings: the practice's own group typed into its list (a bad code refused), then its statistic.
                           CType(f.Controls.Find("RB_BNO", True).Single(), RadioButton).Checked = True
                           ' The settings dialog is filled after it is shown. Finally presses OK
                           ' even if an edit throws, so the modal dialog cannot stay open and hang
                           ' the test.
                           Dialogs.Answer(Sub(d) d.BeginInvoke(Sub()
                                                                   Try
                                                                       Dim groups = d.Controls.OfType(Of nedFormPanel)().Single().FindListView("BNO_LISTA")
                                                                       ' IsEmpty is read before any edit, so it records
                                                                       ' whether the practice had its own groups already.
                                                                       ownGroups = groups.IsEmpty
                                                                       For Each cell In {"BETEGSEG|Emlődaganat", "KEZD_BNO|C50", "VEG_BNO|C5X"}
                                                                           ' Each cell is "column|value". BeginEdit opens that
                                                                           ' column of row 0, and Enter on the edit box commits
                                                                           ' the typed value. The "C5X" end code is the one
                                                                           ' whose refusal is checked at 318.
                                                                           GetType(nedListView).GetMethod("BeginEdit", nf).Invoke(groups, {groups.Items(0), groups.ColumnIndexOf(cell.Split("|"c)(0))})
                                                                           groups.EditBox.Text = cell.Split("|"c)(1)
                                                                           GetType(Control).GetMethod("OnKeyDown", nf).Invoke(groups.EditBox, {New KeyEventArgs(Keys.Enter)})
                                                                       Next
                                                                   Finally
                                                                       PressCaption(d, "OK")
                                                                   End Try
                                                               End Sub))
                           ' The settings are pressed before the BNO report runs, so docs(7) is
                           ' built with the group typed in above. Only then is the window closed.
                           Later(f, Sub() Press(f, "B_BNO"), Sub() report(f, "RB_BNO", {}), Sub() f.Close())
                       End Sub)
        Click(gp.MainMenu, "Btn0104")
        Assert.IsType(Of Statisztikak)(window)
        ' Splitting on both LF and CR with empty entries removed handles either line ending.
        ' Single fails if no line, or more than one line, carries the total.
        Dim total = docs(0).Split({vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries).Single(Function(l) l.Contains("Összesen (5 + 13"))
        Assert.Matches("\s1\s+1\s+2\s*$", total)
        Assert.Contains("Ellátott betegek száma: 1", docs(1))        ' ALAP1
        Assert.Matches("Teszt Tamás \(1990\.02\.02\)\s*10 éves", docs(2))   ' R4C1: due ten years on
        Assert.Contains("Orvos: Dr. Teszt Elek", docs(3))             ' Oltig.tx
        Assert.Matches("Összesen:\s+2\s+2\s+1\s", docs(4))            ' visits, acute respiratory (J00-J22), influenza-like (J10-J11)
        Assert.Matches("C50\s.*\s1\s+0\s+1\s+0\s", docs(5))           ' C5040 counted in C50: a woman, 65 or over
        Assert.Matches("Rosszindulatú daganatok \(C00-C97\)\s+0\s+1\s+1\s", docs(6))   ' under 65, 65 and over, together
        Assert.True(ownGroups)                                        ' the settings open the practice's own groups, none yet
        Assert.Contains(Dialogs.Messages, Function(m) m.Contains("A beírt BNO kód hibás!"))
        Assert.Matches("Emlődaganat \(C50\)\s+0\s+1\s+1\s", docs(7))     ' men, women, together
        ' Visits on the Saturday and the Sunday of a week (2020's 10th: March 7 and 8) both count on its weekend row.
        Dim visits = App.DBConn.RunSqlToList("SELECT RecordID FROM Kartonok WHERE Type='VizsgalatiLap' ORDER BY RecordID")
        App.DBConn.RunSqlCmd($"UPDATE Kartonok SET DateOpen='20200307' WHERE RecordID={visits(0)}")
        App.DBConn.RunSqlCmd($"UPDATE Kartonok SET DateOpen='20200308' WHERE RecordID={visits(1)}")
        ' Only the weekly influenza report runs here, so its text is the ninth entry of docs.
        Dialogs.Answer(Sub(f) Later(f, Sub() report(f, "RB_InfluHeti", {"INFL_EV", "2020", "INFL_HET", "10"}), Sub() f.Close()))
        Click(gp.MainMenu, "Btn0104")
        Assert.Matches("Hétvége:\s+2\s+2\s+1\s", docs(8))
    End Sub

    <Fact>
    Public Sub GP18_DrugSearch_ListsTheMatchingDrugs()
        Dialogs.Reset()
        Dim gp = BeginGP()
        ' The drug finder searches the drug database delivered with the update file, so it has to
        ' be taken over before the menu item opens.
        TakeOverUpdates("Nucleus.GP.update.xml")                      ' the drug database the update site ships
        Click(gp.MainMenu, "Btn0601")
        Dim finder = Application.OpenForms.OfType(Of telroZo.Nucleus.nedRecept.GyogyszerKereso)().Last()
        ' The search term is lowercase while the listed names are uppercase, so the match found
        ' here does not depend on case.
        finder.Controls.OfType(Of Panel)().Single().Controls.OfType(Of TextBox)().Single().Text = "no-spa"
        finder.Controls.OfType(Of Panel)().Single().Controls.OfType(Of Button)().First(Function(b) b.Text = "Keresés").PerformClick()
        Dim list = finder.Controls.OfType(Of ListView)().Single()
        Assert.Equal({"NO-SPA 40 MG TABLETTA", "NO-SPA FORTE 80 MG TABLETTA"}, list.Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(1).Text))
        finder.Close()
    End Sub

    <Fact>
    Public Sub GP22_FullBackup_CopiesTheDatabaseAndNotesTheDay()
        Dialogs.Reset()
        Dim gp = BeginGP()
        ' Yes confirms starting the backup.
        Dialogs.Answer(DialogResult.Yes)
        Click(gp.MainMenu, "Btn13")
        ' The day of the backup is kept in config as yyyy.MM.dd, and exactly one backup file of
        ' the database must exist.
        Assert.Equal(Today.ToString("yyyy.MM.dd"), App.DBConn.GetConfig("LastBackup"))
        Assert.Single(Directory.GetFiles(Path.Combine(App.AppDataFolder, "Backup"), "praxis.sdf.*.backup"))
        Assert.Contains(Dialogs.Messages, Function(m) m.Contains("A biztonsági mentés elkészült."))
    End Sub

    <Fact>
    Public Sub GP13_NEAKReports_WriteTheMonthsRegistrationsFile()
        Dialogs.Reset()
        Dim gp = BeginGP()
        ' Set before the report runs, so the summary at 371 shows this provider code.
        App.SzolgaltatoAdatok.Azonosito = "012345678"                 ' the provider's NEAK code
        NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110").Close()
        NewPatient(gp, "Teszt", "Tamás", "1960.02.02", "1 - Férfi", "333 333 330").Close()
        Assert.Null(App.DBConn.GetDataXML("RecordType='KozgyogyEl'"))    ' B300 refuses a közgyógy record without its data
        Dim folder = IO.Path.Combine(App.AppDataFolder, "Jelentesek")
        Assert.IsType(Of Jelentesek)(MonthsReport(gp.MainMenu, folder, "BKJEL", "BKEV", "BKHO"))
        ' The file is read as code page 852. There is one line per registered patient, and the
        ' numbers entered with spaces appear without them.
        Dim lines = IO.File.ReadAllLines(IO.Directory.GetFiles(folder, "B00*").Single(), Text.Encoding.GetEncoding(852))
        Assert.Equal(2, lines.Count(Function(l) l.StartsWith("BK_1012")))
        Assert.Contains(lines, Function(l) l.Contains("111111110"))
        Assert.Contains(lines, Function(l) l.Contains("333333330"))
        Assert.Contains(Dialogs.Messages, Function(m) m.Contains("A be- és kijelentkezettek jelentése elkészült."))
        Dim summary = Application.OpenForms.OfType(Of RTFDocument)().Last()
        Assert.Contains(IO.Path.GetFileName(IO.Directory.GetFiles(folder, "B00*").Single()), PlainText(summary.Rtf))
        ' Ordinal comparison keeps the check to the exact characters, with no culture-sensitive
        ' matching.
        Assert.Contains("A háziorvosi szolgálat működtetője: 012345678", PlainText(summary.Rtf), StringComparison.Ordinal)
        summary.Close()
    End Sub

    <Fact>
    Public Sub GP13_EJelentes_UploadsTheReportFiles()
        ' A Guid in "N" format gives each run its own folder for the files the server receives.
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), $"ejelentes-{Guid.NewGuid():N}")
        Using server As New EJelentes.EJelentes(0, folder, "ejel", "titok")
            Dialogs.Reset()
            ' The eJelentés credentials and the server's address reach the program through the
            ' config entries passed to BeginGP.
            Dim gp = BeginGP("Password:eJelentes=ejel|titok", $"EJelentesURL={server.Url}")
            App.SzolgaltatoAdatok.Azonosito = "012345678"
            NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110").Close()
            Dim output = IO.Path.Combine(App.AppDataFolder, "Jelentesek")
            IO.Directory.CreateDirectory(output)
            Dialogs.Answer(Sub(f)
                               f.Controls.Find("KimenetiFolder", True).Single().Text = output
                               f.Controls.Find("BKEV", True).Single().Text = Today.ToString("yyyy")
                               f.Controls.Find("BKHO", True).Single().Text = Today.ToString("MM")
                               CType(f.Controls.Find("BKJEL", True).Single(), CheckBox).Checked = True
                               ' BEJL is checked together with the month and output folder before
                               ' B_EJEL is clicked. The click is deferred until the report window
                               ' is shown, and it opens the upload window.
                               f.BeginInvoke(Sub() CType(f.Controls.Find("B_EJEL", True).Single(), Button).PerformClick())
                           End Sub)
            Click(gp.MainMenu, "Btn0108")
            Dim upload = CType(App.AppForms.EJelentes, Form)
            ' After Feladás, the first row of the list must show Elfogadva for the same file name
            ' the server received, and the server must have received exactly one file.
            ButtonOf(upload, "Feladás").PerformClick()
            Dim row = upload.Controls.OfType(Of ListView)().Single().Items(0)
            Assert.Equal("Elfogadva", row.SubItems(1).Text)
            Assert.Equal(IO.Path.GetFileName(row.Text), IO.Path.GetFileName(server.Received().Single()))
            upload.Close()
            ' Closes the summary document the report left open.
            Application.OpenForms.OfType(Of RTFDocument)().Last().Close()
        End Using
    End Sub

    <Fact>
    Public Sub GP24_MassEMail_ReachesThePatientsWithAnAddress()
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), $"mail-{Guid.NewGuid():N}")
        Using server As New MailServer.MailServer(folder, 0, 0)
            Dialogs.Reset()
            Dim gp = BeginGP()
            ' The CommClient value is pipe-separated: host, POP3 port, SMTP port, sender address,
            ' password and a last field. The ports come from the local test server.
            App.DBConn.SetConfig("CommClient", $"127.0.0.1|{server.Pop3Port}|{server.SmtpPort}|rendelo@praxis.hu|titok|-")
            NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110", "maria@example.hu").Close()
            NewPatient(gp, "Teszt", "Tamás", "1960.02.02", "1 - Férfi", "333 333 330", "tamas@example.hu").Close()
            ' This patient has no e-mail address, so the list of addresses holds only the other
            ' two.
            NewPatient(gp, "Cím", "Nélküli", "1970.03.03", "1 - Férfi", "444 444 440").Close()
            Dim listed As New List(Of String)
            Dialogs.Answer(Sub(f)
                               Dim list = f.Controls.OfType(Of ListView)().Single()
                               listed.AddRange(list.Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(1).Text))
                               ' The single-line box takes the subject and the multiline box takes
                               ' the body. The subject is what each received message is checked
                               ' for.
                               f.Controls.OfType(Of TextBox)().First(Function(t) Not t.Multiline).Text = "Influenza oltás"
                               f.Controls.OfType(Of TextBox)().First(Function(t) t.Multiline).Text = "Az oltóanyag megérkezett."
                               f.BeginInvoke(Sub() ButtonOf(f, "Küldés").PerformClick())
                           End Sub)
            Click(gp.MainMenu, "EMAIL")
            Assert.Equal({"maria@example.hu", "tamas@example.hu"}, listed)
            ' WaitFor polls until the server holds two messages, because their arrival is not
            ' assumed to be complete when Click returns.
            Assert.True(Dialogs.WaitFor(Function() server.Messages().Length = 2))
            Assert.All(server.Messages(), Sub(m) Assert.Contains("Influenza oltás", IO.File.ReadAllText(m)))
            Assert.Contains(Dialogs.Messages, Function(m) m.Contains("2 levél elküldve."))
        End Using
    End Sub

    <Fact>
    Public Sub GP23_SyncWithTheMainSystem_TakesOverThePracticesPatients()
        Dialogs.Reset()
        ' The main system: a Nucleus database where the practice's two patients were registered.
        Dim main = BeginGP()
        NewPatient(main, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110").Close()
        NewPatient(main, "Teszt", "Tamás", "1960.02.02", "1 - Férfi", "333 333 330").Close()
        ' The main database's file is captured before the second BeginGP switches App to the
        ' practice's own database.
        Dim mainFile = App.AppConfig.DBFile
        ' The practice's own (subordinate) database, pointed at the main system.
        Dim gp = BeginGP($"MainSystem={mainFile}", "WorkPlaceCode=2")
        Dim log As String = ""
        Dialogs.Answer(Sub(f)
                           ' The sync is started after the window is shown. Its log is read once
                           ' the click has returned, and the window is closed so the Click at 447
                           ' can return.
                           f.BeginInvoke(Sub()
                                             ButtonOf(f, "Szinkronizálás indítása").PerformClick()
                                             log = f.Controls.OfType(Of TextBox)().Single().Text
                                             f.Close()
                                         End Sub)
                       End Sub)
        Click(gp.MainMenu, "SYNC")
        Assert.Contains("Átvett páciensek: 2", log)
        ' The patients taken over are keyed as "surname forename (birth date)". Each also gets one
        ' master card whose Type starts with Törzskarton.
        Assert.Equal({"Minta Mária (1950.01.01)", "Teszt Tamás (1960.02.02)"}, App.DBConn.RunSqlToList("SELECT RecordKey FROM Data WHERE RecordType='SzemAdatok' ORDER BY RecordKey"))
        Assert.Equal(2L, CLng(App.DBConn.RunScalarQry("SELECT COUNT(*) FROM Kartonok WHERE Type LIKE 'Törzskarton%'")))
    End Sub

    <Fact>
    Public Sub GP11_OSAP1021_CountsTheRegisteredPopulation()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), $"osap-{Guid.NewGuid():N}")).FullName
        ' Each patient is registered on 2020.01.02 through the new-patient card, so both fall into
        ' the registered population being counted.
        For Each p In {("Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110"), ("Teszt", "Tamás", "1990.02.02", "1 - Férfi", "333 333 330")}
            Click(gp.MainMenu, "Btn0401")
            Dim f = OpenCard("Új saját beteg")
            FillPatient(f, p.Item1, p.Item2, p.Item3, p.Item4, p.Item5)
            f.SetControlValue("REGISZTER", "BEJELENT_IDO", "2020.01.02")      ' registered before the statistics' year
            Press(f, "BtnSave")
            Application.OpenForms.OfType(Of nedForm)().Last().Close()
        Next
        Dim total As String = ""
        ' Two answers are queued. This first one takes the statistics window opened by Btn0104 and
        ' opens the OSAP window through OSAPXML. The second callback then drives that OSAP window.
        Dialogs.Answer(Sub(f) f.BeginInvoke(Sub()
                                                CType(f.Controls.Find("OSAPXML", True).Single(), Button).PerformClick()
                                                f.Close()
                                            End Sub))
        Dialogs.Answer(Sub(f)
                           Press(f, "BREFRESH")
                           Dim row = CType(f.Controls.Find("BEJLAKOS", True).Single(), ListView).Items(13)
                           ' Skip(2) drops the row's first two cells. The remaining counts are
                           ' joined with spaces, giving "1 1 2" for one man and one woman.
                           total = String.Join(" ", row.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Skip(2).Select(Function(s) s.Text))
                           ' The XML of the statistics from KSH's template, with the practice's data the form requires.
                           For Each c In {"NEME", "PRAXTIP", "KORZET", "MVISZONY", "TEK", "UGYHNAP", "UGYHVEGE"}
                               ' Every combo the form requires gets its first entry, and the text
                               ' fields below get the data the XML needs.
                               CType(f.Controls.Find(c, True).Single(), ComboBox).SelectedIndex = 0
                           Next
                           For Each c In {("M003_G", "12345678"), ("FECA219", "2"), ("JEMAIL", "orvos@example.hu"), ("KEMAIL", "orvos@example.hu"), ("MF291", "1")}
                               f.Controls.Find(c.Item1, True).Single().Text = c.Item2
                           Next
                           ' The folder dialog that BGenXML opens is answered with the temporary
                           ' folder, which is where the XML file is read from at 487.
                           Dialogs.Answer(Sub(d) PickFolder(d, folder))
                           Later(f, Sub() Press(f, "BGenXML"), Sub() f.Close())
                       End Sub)
        Click(gp.MainMenu, "Btn0104")
        Assert.Equal("1 1 2", total)                                    ' men, women, all
        Dim xml = File.ReadAllText(Path.Combine(folder, "adat_1021_23_0_12345678.xml"))
        Assert.Contains("<name>id</name>            <value>12345678</value>", xml)
        ' The SOR_FIU and SOR_NOK rows are counted separately, 38 and 40 of them.
        Assert.Equal(38, System.Text.RegularExpressions.Regex.Matches(xml, "<identifier>SOR_FIU</identifier>").Count)   ' the KSH disease groups
        Assert.Equal(40, System.Text.RegularExpressions.Regex.Matches(xml, "<identifier>SOR_NOK</identifier>").Count)
    End Sub

End Class
