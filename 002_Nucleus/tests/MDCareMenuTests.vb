' Opens windows of the statistics, tools and program menus from the main menu and works them as a
' user would. Each test then checks what the window leaves: report text, stored rows, files,
' configuration values or visible windows. TwoVisits seeds two exam sheets of one patient and
' VisitsOfMarch selects the statistic that counts them. WithNetService runs the separate NET
' service process around a block of work, using a port taken from FreePort. Each test resets the
' dialog answers first and closes all windows in Finally. MD28 and MD30 also clear the database
' file path there.
Imports Nucleus

''' <summary>
''' MD's menu jobs behind the licence gate: the windows of the Kimutatások, Eszközök and Program
''' menus, each opened from the main menu and worked as a user does.
''' </summary>
Public Class MDCareMenuTests

    ''' <summary>Two exam sheets of March 2024 with their care types, as the exam sheet stores them.</summary>
    Private Shared Sub TwoVisits()
        ' Both sheets belong to one patient. Their record keys are yyyyMMdd dates, and the same
        ' dates go into Kartonok as DateOpen, so both fall inside the month that VisitsOfMarch
        ' selects.
        Dim root = Patient("Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
        ' Each tuple is a care type code, its name and the sheet's date. The two names differ, so
        ' the statistic shows each type once.
        For Each v In {("1", "Első vizsgálat", "20240305"), ("2", "Kontroll vizsgálat", "20240310")}
            Dim id = App.DBConn.RunSqlAddRecord("VizsgalatiLap", 1, v.Item3, root, 0, $"<Record ELL_TIP=""{v.Item2}"" _ELL_TIP=""{v.Item1}"" />")
            App.DBConn.RunSqlCmd($"INSERT INTO Kartonok (RecordID, Root, Type, DateOpen, ExtraID) VALUES ({id}, {root}, 'VizsgalatiLap', '{v.Item3}', 0)")
        Next
    End Sub

    ''' <summary>Chooses the visits-by-care-type statistic of March 2024 in the statistics window.</summary>
    Private Shared Sub VisitsOfMarch(stat As Form)
        ' RB_ELLATAS picks the by-care-type statistic, and the two pickers bound it to a whole
        ' month that covers both sheets.
        Find(Of RadioButton)(stat, "RB_ELLATAS").Checked = True
        Find(Of DateTimePicker)(stat, "FROM_ELL").Value = New Date(2024, 3, 1)
        Find(Of DateTimePicker)(stat, "TO_ELL").Value = New Date(2024, 3, 31)
    End Sub

    <Fact>
    Public Sub MD15_Statistics_CountsTheVisitsByCareType()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            TwoVisits()
            ' The answer sets the choice, presses OK and closes the statistics window, leaving
            ' only the report open from this job.
            Dialogs.Answer(Sub(f)
                               VisitsOfMarch(f)
                               Find(Of Button)(f, "OK_Button").PerformClick()
                               f.Close()
                           End Sub)
            Click(md.MainMenu, "Btn0104")
            ' Last takes the newest RTFDocument in case other documents are open.
            Dim doc = App.FormMgr.Forms.OfType(Of RTFDocument).Last()
            Assert.StartsWith("Ellátások száma ellátási okok szerint", doc.Text)
            ' Splitting each line on tabs and spaces and joining the pieces with single spaces
            ' removes column padding. A line of Első vizsgálat, a tab and 1 becomes "Első
            ' vizsgálat 1", which is the form the asserts compare.
            Dim lines = Box(doc).Lines.Select(Function(l) String.Join(" ", l.Split({ControlChars.Tab, " "c}, StringSplitOptions.RemoveEmptyEntries))).ToList()
            Assert.Contains("Első vizsgálat 1", lines)
            Assert.Contains("Kontroll vizsgálat 1", lines)
            ' One visit of each type gives a total of 2.
            Assert.Contains("Összesen: 2", lines)
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD15_Statistics_CountsTheImagingPointsAndTheDiagnosesOfAWorkplaceAndTheScreenings()
        Dialogs.Reset()
        ' BeginMD is started here with the MECT program option, unlike the other tests.
        Dim md = BeginMD("ProgramOptions=MECT")
        Try
            Dim root As Long
            Dim ctmr = NewCard(md, "Btn0302", "CTMR", root)
            ' The OEPFIN box on the CT/MR card's ELLATASNAPLO panel is ticked before any codes are
            ' typed.
            ctmr.SetControlValue("ELLATASNAPLO", "OEPFIN", "True")
            ' The codes are typed into new rows of the list, which names them from the shipped OENO list (its points ship too).
            Dim codes = CType(ctmr.FindPanel("VIZSGADATOK").GetControl("OENOList"), nedListView)
            ' OnMouseUp and OnKeyDown are protected members of Control, so they are invoked by
            ' reflection.
            Dim flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
            Dim typeRow = Sub(list As nedListView, code As String)
                              ' A left click 5 pixels from the left edge and 5 above the list's
                              ' bottom edge, then the code in EditBox, then Enter, has the list
                              ' add the row as if a user had typed it.
                              GetType(Control).GetMethod("OnMouseUp", flags).Invoke(list, {New MouseEventArgs(MouseButtons.Left, 1, 5, list.Height - 5, 0)})
                              list.EditBox.Text = code
                              GetType(Control).GetMethod("OnKeyDown", flags).Invoke(list.EditBox, {New KeyEventArgs(Keys.Enter)})
                          End Sub
            typeRow(codes, "34410")
            ' The same code is typed twice, which gives two rows that the points statistic later
            ' counts as 2.
            typeRow(codes, "34410")
            ' Items(1) is the second row. It shows the name was filled in for the repeated code
            ' too.
            Assert.Equal("Koponya CT vizsgálat, natív", codes.Items(1).SubItems(1).Text)
            Press(ctmr, "BtnSave")
            Dim sheet = CardFor(md, "Btn0301", "VizsgalatiLap")
            Dim diags = CType(sheet.FindPanel("DIAGNOZIS").GetControl("DIAGNOZIS"), ListView)
            ' Rows go straight into the diagnosis ListView, with an empty first column, the name
            ' second and the code third.
            diags.Items.Add(New ListViewItem({"", "Hypertonia", "I10"}))
            diags.Items.Add(New ListViewItem({"", "Diabetes mellitus", "E11"}))
            Press(sheet, "BtnSave")
            Dim master = CardFor(md, "Btn02", "Torzskarton")
            ' The workplace text set on the master card is the same text the report answer types
            ' into MH_BNO below.
            master.SetControlValue("MUNKAHELY", "MUNKAHELY", "Gyár Kft.")
            Press(master, "BtnSave")
            ' A complex screening whose summary names a diagnosis, typed as a code into a new row.
            Dim screening = CardFor(md, "Btn0304", "SZURES1")
            typeRow(CType(screening.FindPanel("SUMMARY").GetControl("SUMMDIAG"), nedListView), "E669")
            Press(screening, "BtnSave")
            ' report queues the statistics window's answer: the chosen radio button, the
            ' workplace, and today as yyyyMMdd in DATUMOK. It then clicks Btn0104, checks the
            ' newest RTFDocument's title and returns its lines, normalised as in the first
            ' statistic.
            Dim report = Function(choice As String, title As String)
                             Dialogs.Answer(Sub(f)
                                                Find(Of RadioButton)(f, choice).Checked = True
                                                Find(Of TextBox)(f, "MH_BNO").Text = "Gyár Kft."
                                                Find(Of TextBox)(f, "DATUMOK").Text = Today.ToString("yyyyMMdd")
                                                Find(Of Button)(f, "OK_Button").PerformClick()
                                                f.Close()
                                            End Sub)
                             Click(md.MainMenu, "Btn0104")
                             Dim doc = Application.OpenForms.OfType(Of RTFDocument).Last()   ' the prescriptions' report is shown outside the form manager
                             Assert.StartsWith(title, doc.Text)
                             Return Box(doc).Lines.Select(Function(l) String.Join(" ", l.Split({ControlChars.Tab, " "c}, StringSplitOptions.RemoveEmptyEntries))).ToList()
                         End Function
            ' Two rows of the same code give a count of 2 and a points total of 18000, twice the
            ' value of one exam.
            Assert.Contains("34410 Koponya CT vizsgálat, natív 2 18000", report("RB_Pontok", "Ellátások pontértéke"))
            Dim lines = report("RB_BNOStat", "Betegség statisztika")
            Assert.Contains("E11 Diabetes mellitus 1", lines)
            Assert.Contains("I10 Hypertonia 1", lines)
            ' The typed E669 is listed under the five-character E6690, named from the shipped list
            ' and counted once, with one screening in all.
            lines = report("RB_SzurStat", "Szűrés statisztika")
            Assert.Contains("E6690 Obésité, sans précision 1", lines)
            Assert.Contains("Összes elvégzett szűrések száma: 1", lines)
            ' One acute prescription sent to EESZT twice today (two RS events) counts once.
            Dim rx = App.DBConn.DBClient.RunSqlCmdID("INSERT INTO Receptek (RecordID, Root, Parent, Type, Status) VALUES (0, @R, 0, 'T', 1)", "@R", root)
            For i = 1 To 2
                ' These are two RS events for the same prescription on the same day, yet the count
                ' must stay 1, so the report counts prescriptions rather than events.
                App.DBConn.DBClient.RunSqlCmdID("INSERT INTO EETD (ETY, REF, DTM, STA) VALUES ('RS', @R, @D, 1)", "@R", rx, "@D", Now)
            Next
            Assert.Contains("Összesen: 1", report("RB_Receptek", "Kiállított receptek"))
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD16_StatisticToExcel_WritesTheWorkbook()
        Dialogs.Reset()
        Dim md = BeginMD()
        ' The workbook path lies under the app data folder, and the save dialog's answer points
        ' there.
        Dim file = Path.Combine(App.AppDataFolder, "ellatasok.xlsx")
        Try
            TwoVisits()
            Dialogs.Answer(Sub(f) f.BeginInvoke(Sub()
                                                    VisitsOfMarch(f)
                                                    ' The save dialog is answered with the file's name.
                                                    Dialogs.Answer(Sub(d) PickFile(d, file, "Save"))
                                                    ' The nested answer is queued before EXP_Button is
                                                    ' pressed, so it is in place for the save dialog
                                                    ' that button brings up.
                                                    Find(Of Button)(f, "EXP_Button").PerformClick()
                                                    f.Close()
                                                End Sub))
            Click(md.MainMenu, "Btn0104")
            ' The file must exist, and the confirmation message must have been shown.
            Assert.True(IO.File.Exists(file))
            Assert.Contains(Dialogs.Messages, Function(m) m.Contains("Az excel fájl létrehozva."))
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD17_GroupEditor_SavesTheGroupsRows()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            ' The editor is worked outside the watcher's tick, so that its own questions get answered.
            Dialogs.Answer(Sub(f) f.BeginInvoke(Sub()
                                                    ' Buttons are found by their text among those of the
                                                    ' window's single FlowLayoutPanel. The query is
                                                    ' lazy, so it is evaluated again at each Single
                                                    ' call.
                                                    Dim buttons = f.Controls.OfType(Of FlowLayoutPanel)().Single().Controls.OfType(Of Button)()
                                                    ' The group name is typed into the private _Csoport
                                                    ' combo, and Megnyitás loads that group's rows into
                                                    ' the grid.
                                                    CType(Field(f, "_Csoport"), ComboBox).Text = "Ellenjegyzők"
                                                    buttons.Single(Function(b) b.Text = "Megnyitás").PerformClick()
                                                    ' The grid's DataSource is a DataTable. Rows added
                                                    ' to it appear in the grid, and Mentés saves them.
                                                    Dim rows = CType(CType(Field(f, "_Grid"), DataGridView).DataSource, DataTable)
                                                    ' The first column is left DBNull, followed by the
                                                    ' code and the name.
                                                    rows.Rows.Add(DBNull.Value, "12345", "Dr. Teszt Elek")
                                                    rows.Rows.Add(DBNull.Value, "23456", "Dr. Minta Béla")
                                                    buttons.Single(Function(b) b.Text = "Mentés").PerformClick()
                                                    f.Close()
                                                End Sub))
            Click(md.MainMenu, "Btn0105")
            ' The saved rows come back as the code, " - " and the value, ordered by code, so 12345
            ' comes before 23456.
            Assert.Equal({"12345 - Dr. Teszt Elek", "23456 - Dr. Minta Béla"}, App.DBConn.RunSqlToList("SELECT Code+' - '+Value FROM Lists WHERE Name='Ellenjegyzők' ORDER BY Code"))
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD18_OncocytologyLog_ListsTheCytologyDocuments()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Dim root = Patient("Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
            For Each d In {"2024.03.05", "2024.03.06"}
                ' Each row is a cytology document of the patient with no parent sheet.
                App.DBConn.RunSqlCmd($"INSERT INTO Dokumentumok (Root, Parent, ReportName, DocType, Description, Status, Created, LastUpdated) VALUES ({root}, 0, 'rtf_cyto14', 'Hozott cytológiai lelet', 'Lelet', 0, '{Date.Now:yyyy-MM-dd HH:mm:ss}', '{Date.Now:yyyy-MM-dd HH:mm:ss}')")
            Next
            Click(md.MainMenu, "Btn0106")
            Dim naplo = CType(App.AppForms.OnkocytNaplo, Naplo)
            Dim grid = naplo.Grid
            ' A DataGridView may show a blank new row at the end, so only rows that are not
            ' IsNewRow are counted.
            Assert.True(Dialogs.WaitFor(Function() grid.Rows.Cast(Of DataGridViewRow)().Count(Function(r) Not r.IsNewRow) = 2))
            Assert.Equal("Minta Mária", grid.Rows(0).Cells("Név").Value)
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD26_Calendar_AddsTheDaysEvents()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Click(md.MainMenu, "Btn07")
            ' Btn07 opens Naptar and keeps it in App.AppForms.
            Dim cal = CType(App.AppForms.Naptar, Form)
            Dim subject = CType(Field(cal, "_subject"), TextBox)
            Dim add = ButtonOf(cal, "Új esemény")
            ' Each subject is typed into the private _subject box and added with the Új esemény
            ' button.
            For Each s In {"Konzílium", "Megbeszélés"}
                subject.Text = s
                add.PerformClick()
            Next
            Dim events = CType(Field(cal, "_events"), ListView)
            ' The third column holds the subject, and sorting makes the check independent of list
            ' order.
            Assert.Equal({"Konzílium", "Megbeszélés"}, events.Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(2).Text).OrderBy(Function(x) x))
            ' A fresh PraxisCalendar reads the events back for the span from today to tomorrow.
            ' Both events must therefore be stored for today, not only listed in the window.
            Assert.Equal(2, New PraxisCalendar(Nothing).GetEvents(Today, Today.AddDays(1)).Rows.Count)
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD28_Backup_CopiesTheDatabase()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            ' The backup job is given a database file path to copy, which is cleared again in
            ' Finally.
            App.AppConfig.DBFile = Path.Combine(App.AppDataFolder, "praxis.sdf")
            ' Yes answers the job's question before it copies.
            Dialogs.Answer(DialogResult.Yes)
            Click(md.MainMenu, "Btn13")
            ' Exactly one file must appear in the Backup folder whose name is praxis.sdf, then any
            ' text, then .backup.
            Assert.Single(Directory.GetFiles(Path.Combine(App.AppDataFolder, "Backup"), "praxis.sdf.*.backup"))
            ' LastBackup holds today's date in yyyy.MM.dd form.
            Assert.Equal(Today.ToString("yyyy.MM.dd"), App.DBConn.GetConfig("LastBackup"))
        Finally
            App.AppConfig.DBFile = ""
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD29_About_ShowsTheModulesVersions()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Dim shown = ""
            Dialogs.Answer(Sub(f)
                               ' The window's title and the text of each top-level control are
                               ' joined, so the check finds the module line wherever it sits.
                               shown = f.Text & ": " & String.Join(" ", f.Controls.Cast(Of Control)().Select(Function(c) c.Text))
                               f.Close()
                           End Sub)
            Click(md.MainMenu, "Btn14")
            Assert.StartsWith("Névjegy", shown)
            Assert.Contains("EESZT modul:", shown)
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD24_DrugFinder_ListsTheDrugsOfTheName()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            ' Of the three drugs, two names start with ASPIRIN and one does not.
            For Each d In {("111111111", "ASPIRIN 100 MG TABLETTA", "B01AC06"), ("222222222", "ASPIRIN 500 MG TABLETTA", "N02BA01"), ("333333333", "NO-SPA 40 MG TABLETTA", "A03AD02")}
                App.DBConn.RunParametricSql("INSERT INTO GYOGYSZ (OEP_TTT, OEP_NEV, OEP_ATC) VALUES (@T, @N, @A)", "@T", d.Item1, "@N", d.Item2, "@A", d.Item3)
            Next
            Click(md.MainMenu, "Btn0601")
            Dim finder = CType(App.AppForms.GyogyszerKereso, Form)
            CType(Field(finder, "_Search"), TextBox).Text = "ASPIRIN"
            ' Keresés runs the search with the term typed into the private _Search box.
            PressCaption(finder, "Keresés")
            Dim list = CType(Field(finder, "_List"), ListView)
            Assert.True(Dialogs.WaitFor(Function() list.Items.Count = 2))
            ' The first column holds each drug's code, so the two ASPIRIN rows are identified by
            ' their codes.
            Assert.Equal({"111111111", "222222222"}, list.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).OrderBy(Function(x) x))
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD30_Settings_StoresTheConfigurationAndTakesItOn()
        Dialogs.Reset()
        Dim md = BeginMD()
        Dim arch = Path.Combine(App.AppDataFolder, "Archivum")
        Try
            ' With this name the settings window writes Nucleus.config into the app data folder,
            ' which is where it is loaded from below.
            App.AppConfigFile = "Nucleus.config"
            App.AppConfig.DBFile = Path.Combine(App.AppDataFolder, "praxis.sdf") : App.AppConfig.DBCEVer = "4.0"
            Dialogs.Answer(Sub(f) f.BeginInvoke(Sub()
                                                    ' ArchiveFolder is the only field changed before OK.
                                                    Find(Of TextBox)(f, "ArchiveFolder").Text = arch
                                                    Find(Of Button)(f, "OK_Button").PerformClick()
                                                End Sub))
            Click(md.MainMenu, "Setup")
            ' The folder is stored as the ArchFolder element under the config file's root, and
            ' App.AppConfig takes it on at once.
            Assert.Equal(arch, XDocument.Load(Path.Combine(App.AppDataFolder, "Nucleus.config")).Root.Element("ArchFolder").Value)
            Assert.Equal(arch, App.AppConfig.ArchFolder)
        Finally
            App.AppConfig.DBFile = "" : App.AppConfig.ArchFolder = ""
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD33_Exit_WithAChangedCardAsksBeforeLeaving()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Patient("Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
            ' Typing a complaint into the new sheet's PANASZ panel leaves a changed card that has
            ' not been saved.
            CardFor(md, "Btn03", "VizsgalatiLap").FindPanel("PANASZ").SetControlValue("PANASZOK", "Fejfájás")
            ' Leaving ends the program (and the test run): the question is answered No.
            Dialogs.Answer(DialogResult.No)
            Click(md.MainMenu, "Exit")
            Assert.Contains(Dialogs.Messages, Function(m) m.Contains("Biztos, hogy mentés nélkül bezár minden ablakot, és kilép a programból?"))
            ' Answering No keeps the program running, so the main menu stays visible.
            Assert.True(md.MainMenu.Visible)
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    ''' <summary>A free port of this machine.</summary>
    Private Shared Function FreePort() As Integer
        ' Port 0 lets the system choose an unused loopback port. The listener stops right after
        ' the number is read, so the port is free again for the service to take.
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        ' Assigning to the function name sets the return value, and the listener is still stopped
        ' afterwards.
        FreePort = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
    End Function

    ''' <summary>
    ''' Runs <paramref name="work"/> while NucleusNetService runs on the practice's database, started from a
    ''' console as the README starts it (its folder under CommonApplicationData with Main.config), once its remote TAJ check runs.
    ''' </summary>
    Private Shared Sub WithNetService(work As Action)
        ' A fresh name for each run, made of the GUID's 32 hex digits, keeps each service's folder
        ' separate.
        Dim name = $"md-{Guid.NewGuid():N}"
        Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "telroZo", "Nucleus", name)
        Directory.CreateDirectory(folder)
        ' Main.config names the database as the app data folder and the database file name, joined
        ' by a pipe.
        File.WriteAllText(Path.Combine(folder, "Main.config"), $"<NucleusConfig><DBInst>{App.AppDataFolder}|{Path.GetFileName(App.AppConfig.DBFile)}</DBInst></NucleusConfig>")
        ' The service runs under mono with its executable path quoted, and the folder name and
        ' Main as arguments. Standard output is redirected so its lines can be read.
        Dim service = Process.Start(New ProcessStartInfo("mono", $"""{Path.Combine(AppContext.BaseDirectory, "NucleusNetService.exe")}"" {name} Main") With {
                                        .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True})
        Try
            ' Lines are read until the ready line appears or the output ends. If the output ends,
            ' the loop stops too, and the assert below then still needs the process to be running.
            Dim ready = Task.Run(Sub()
                                     Dim line As String
                                     Do
                                         line = service.StandardOutput.ReadLine()
                                     Loop Until line Is Nothing OrElse line = "Távoli TAJ ellenőrzés inicializálva."
                                 End Sub)
            ' The service gets up to 60 seconds to print the ready line.
            Assert.True(ready.Wait(60000) AndAlso Not service.HasExited)
            work()
        Finally
            ' The service is killed if it is still running and its folder is removed, whether or
            ' not work succeeded.
            If Not service.HasExited Then service.Kill()
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub MD34_TAJCheck_StoresTheLoginSuspendsAndShowsTheConsole()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            ' TypeIn supplies the user name and password that TAJELL_PWD asks for, and both end up
            ' in Config as OjoteUSR and OjotePWD.
            Dialogs.TypeIn("OBVN-12345USER", "titok")
            Click(md.MainMenu, "TAJELL_PWD")
            Assert.Equal({"OBVN-12345USER", "titok"}, {App.DBConn.GetConfig("OjoteUSR"), App.DBConn.GetConfig("OjotePWD")})
            ' This step creates the console, which is then found in App.AppForms.
            Dim console = CType(App.AppForms.TAJKonzol, TAJCheckConsole)
            Assert.NotNull(console)
            ' The exam sheet's unchecked TAJ, clicked, is checked at NEAK with the doctor's login and the answer shown on it.
            Using neak As New NEAKService.NEAKService(0, "OBVN-12345USER", "titok", {"111 111 110;Z;1", "418 607 190;Z;1"})
                ' OjoteURL points the checks at this service.
                App.DBConn.SetConfig("OjoteURL", neak.Url)
                Dim root As Long
                Dim label = NewCard(md, "Btn0301", "VizsgalatiLap", root).FindPanel("GYOGYSZERELES").GetControl("_TAJELL")
                ' A new sheet shows the failed-check text until its label is clicked.
                Assert.Equal("A TAJ ellenőrzés nem sikerült", label.Text)
                ClickOn(label)
                Assert.True(Dialogs.WaitFor(Function() label.Text = "Biztosítási jogviszony rendben"))
                ' The answer is also stored in the TAJ table, with Valid set to 1.
                Assert.Equal(1L, CLng(App.DBConn.RunScalarQry("SELECT Valid FROM TAJ WHERE TAJ='111 111 110'")))
                ' A CT/MR card of a patient without entitlement shows the NEAK financing box (the login is the practice's);
                ' ticked, the financing's label (nothing checked yet) checks when clicked.
                Patient("Teszt", "Elek", "1960.02.02", "1 - Férfi", "222 222 220")
                ' This patient's TAJ is not among the service's TAJs, so the check must report no
                ' entitlement.
                Choose("Teszt")
                Click(md.MainMenu, "Btn0302")
                Dim ctmr = Card("CTMR")
                Assert.True(ctmr.FindPanel("ELLATASNAPLO").GetControl("OEPFIN").Visible)
                ctmr.SetControlValue("ELLATASNAPLO", "OEPFIN", "True")
                label = ctmr.FindPanel("OEPFINA").GetControl("_TAJELL")
                ClickOn(label)
                Assert.True(Dialogs.WaitFor(Function() label.Text = "Nincs érvényes biztosítási jogviszony!"))
                ' NET 4: with RemoteTAJCheck on, the NET service checks the clicked sheets' TAJs; the open sheets and the console show the answers.
                App.DBConn.SetConfig("RemoteTAJCheck", "true")
                ' The port for the NET service comes from FreePort and is stored as the Version of
                ' the NucleusNETEnabled row.
                App.DBConn.RunParametricSql("INSERT INTO Config (ConfigPar, ConfigString, ResourceName, Version) VALUES ('NucleusNETEnabled', 'true', 'LocalService', @Port)", "@Port", FreePort())
                WithNetService(Sub()
                                   Dim labels As New Dictionary(Of Control, String)
                                   ' The service knows the first TAJ but not the second, and the
                                   ' expected label text follows from that.
                                   For Each p In {("Kovács", "418 607 190", "Biztosítási jogviszony rendben"), ("Szabó", "451 422 792", "Nincs érvényes biztosítási jogviszony!")}
                                       Dim pid = Patient(p.Item1, "Anna", "1970.03.03", "2 - Nő", p.Item2)
                                       Choose(p.Item1)
                                       Click(md.MainMenu, "Btn0301")
                                       ' The sheet is looked up by resource name and patient ID,
                                       ' and WaitFor waits until it is open.
                                       Dim sheet = Function() Application.OpenForms.OfType(Of nedForm)().SingleOrDefault(Function(f) f.ResourceName = "VizsgalatiLap" AndAlso f.Content?.PID = pid)
                                       Dialogs.WaitFor(Function() sheet() IsNot Nothing)
                                       labels(sheet().FindPanel("GYOGYSZERELES").GetControl("_TAJELL")) = p.Item3
                                       ' labels.Keys.Last() is the label just added for this
                                       ' patient.
                                       ClickOn(labels.Keys.Last())
                                   Next
                                   For Each l In labels
                                       Assert.True(Dialogs.WaitFor(Function() l.Key.Text = l.Value, 30))  ' the service and the console each look every 5 s
                                   Next
                               End Sub)
                ' Items(0) holds the second patient's TAJ, the last one clicked, so the console
                ' lists the newest answer first.
                Dim newest = console.Controls.OfType(Of ListView)().Single().Items(0)
                Assert.Equal({"451 422 792", "A TAJ számhoz nem tartozik jogviszony."}, {newest.SubItems(1).Text, newest.SubItems(3).Text})
            End Using
            ' TAJELL_OFF suspends the console, and TAJELL_STATUS then shows it.
            Click(md.MainMenu, "TAJELL_OFF")
            Assert.True(console.Suspended)
            Click(md.MainMenu, "TAJELL_STATUS")
            Assert.True(console.Visible)
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD31_MD32_HelpAndReleaseNotes_ShowTheSitesPages()
        Dialogs.Reset()
        Dim md = BeginMD()
        Dim pages As New List(Of String)
        Try
            ' The help pages are served from the site folder on port 18080 for the length of the
            ' Using block.
            Using site As New WebSite.WebSite(18080, Path.Combine(AppContext.BaseDirectory, "site"))
                ' The help opens beside the program, the release notes as a dialog.
                Click(md.MainMenu, "Help")
                ' Help opens a normal window, so it is found among the open forms by its title.
                Dim help = Application.OpenForms.Cast(Of Form)().Single(Function(f) f.Text.StartsWith("Nucleus felhasználói segédlet"))
                ' The text arrives only after the page loads, so the test waits until it is not
                ' empty.
                Dialogs.WaitFor(Function() Find(Of RichTextBox)(help, "HelpText").Text <> "")
                pages.Add(help.Text & ": " & Find(Of RichTextBox)(help, "HelpText").Text)
                ' The release notes open as a dialog, so they are read by an answer queued before
                ' VerInfo.
                Dialogs.Answer(Sub(f)
                                   pages.Add(f.Text & ": " & Find(Of RichTextBox)(f, "HelpText").Text)
                                   f.Close()
                               End Sub)
                Click(md.MainMenu, "VerInfo")
            End Using
            ' (?s) lets the dot match line breaks, so each pattern spans the whole page text.
            Assert.Matches("(?s)^Nucleus felhasználói segédlet - On-line segítség: .*Nucleus Kommunikátor", pages(0))
            Assert.Matches("(?s)^Változások a Nucleus MD programban - 1.0.0.0: .*Az első kiadás.", pages(1))
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD20_PregnancyCareLog_ListsTheCaredPregnancies()
        Dialogs.Reset()
        ' The provider's specialty code is set before BeginMD starts the main menu.
        App.SzolgaltatoAdatok.Szakmakod = "0400"
        Dim md = BeginMD()
        Try
            ' Two pregnant patients, each with a pregnancy care on today's sheet, as the gynaecology sheet stores it.
            For Each p In {("Minta", "111 111 110", "2025.06.01"), ("Teszt", "222 222 220", "2025.07.15")}
                Dim root = Patient(p.Item1, "Anna", "1990.01.01", "2 - Nő", p.Item2)
                ' The sheet's care type is given in both ELL_TIP and _ELL_TIP, and a TerhGond
                ' record is added under the sheet.
                Dim sheet = App.DBConn.RunSqlAddRecord("VizsgalatiLap", 51, Today.ToString("yyMMdd") & "101", root, 0, "<Record ELL_TIP=""Terhesgondozás"" _ELL_TIP=""F3"" />")
                App.DBConn.RunSqlCmd($"INSERT INTO Kartonok (RecordID, Root, Type, DateOpen, ExtraID) VALUES ({sheet}, {root}, 'VizsgalatiLap', '{Today:yyyyMMdd}', 0)")
                App.DBConn.RunSqlAddRecord("TerhGond", 1, "", sheet, sheet, $"<Record VARHSZUL=""{p.Item3}"" SZTERHH=""20 hét"" />")
            Next
            Click(md.MainMenu, "Btn0309")
            Dim grid = CType(App.AppForms.Gondozasok, Naplo).Grid
            Assert.True(Dialogs.WaitFor(Function() grid.Rows.Cast(Of DataGridViewRow)().Count(Function(r) Not r.IsNewRow) = 2))
            ' The names are sorted, so row order is not checked.
            Assert.Equal({"Minta Anna", "Teszt Anna"}, grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells("Név").Value)).OrderBy(Function(x) x))
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

End Class
