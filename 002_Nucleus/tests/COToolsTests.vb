''' <summary>
''' CO's tools of the main menu behind the licence gate: eMedworks, help and release notes, exit,
''' the TAJ check, the master-data take-over, the Excel import and the document import (CO jobs
''' 18, 22–24, 27–29), worked as a user works them.
''' </summary>
Public Class COToolsTests

    ''' <summary>Opens the window of the menu entry, presses its button, answers the file dialog with the file and returns the window's log.</summary>
    Private Shared Function RunImport(co As Global.Nucleus.NucleusCO, entry As String, button As String, answer As Action(Of Form)) As String
        ' Filled by the second later step and returned once Click comes back. It stays empty if
        ' the window never reaches that step.
        Dim log = ""
        ' The menu entry opens a window whose steps run later: register the file or folder answer,
        ' press the button, then copy the first multiline textbox (the log) and close the window.
        Dialogs.Answer(Sub(f) Later(f, Sub()
                                           Dialogs.Answer(answer)
                                           PressCaption(f, button)
                                       End Sub,
                                       Sub()
                                           log = All(f).OfType(Of TextBox)().First(Function(t) t.Multiline).Text
                                           f.Close()
                                       End Sub))
        Click(co.MainMenu, entry)
        Return log
    End Function

    <Fact>
    Public Sub CO18_eMedworks_ShowsTheEmployeesResults()
        Dialogs.Reset()
        ' A file name with a fresh GUID gives each run its own results file.
        Using results As New ResultServer.ResultServer(0, Path.Combine(Path.GetTempPath(), $"leletek-{Guid.NewGuid():N}.txt"))
            Dim co = BeginCO("eMedWorkSEnabled=true")
            ' Registers the local results server's address as the lab configuration that the
            ' eMedworks window uses.
            App.DBConn.RunParametricSql("INSERT INTO Config (ConfigPar, ConfigString, ResourceName) VALUES ('eMedWorksConf1', @Url, 'Labor')", "@Url", results.Url)
            COData.Employee(COData.Employer(co, "Gyár Kft."), "Kiss", "Éva", "1980.02.02", "222 222 220")
            ' Two result lines carry the employee's TAJ digits and one carries another TAJ. The
            ' other patient's 6.1 mmol result must not reach the employee's answer.
            File.WriteAllLines(results.File, {$"222222220;{Today:yyyy.MM.dd};Glükóz;5.4;mmol/l", $"222222220;{Today:yyyy.MM.dd};Koleszterin;4.9;mmol/l", $"123456788;{Today:yyyy.MM.dd};Glükóz;6.1;mmol/l"})
            Click(co.MainMenu, "Btn23")
            ' The eMedworks window stays open after the menu click; the test reads its answer box
            ' and closes it.
            Dim w = CType(App.AppForms.EMedworksKomm, Form)
            Choose("Kiss")
            PressCaption(w, "Páciens...")
            Dim answer = All(w).OfType(Of TextBox)().First(Function(t) t.Multiline).Text
            w.Close()
            Assert.Contains("Glükóz", answer)
            Assert.Contains("Koleszterin", answer)
            Assert.DoesNotContain("6.1 mmol", answer)
        End Using
    End Sub

    <Fact>
    Public Sub CO22_HelpAndReleaseNotes_ShowTheSitesPages()
        Dialogs.Reset()
        Dim co = BeginCO()
        Dim pages As New List(Of String)
        ' The help window loads its page from this local site on port 18080, which serves the
        ' test's site folder.
        Using site As New WebSite.WebSite(18080, Path.Combine(AppContext.BaseDirectory, "site"))
            Click(co.MainMenu, "Help")
            Dim help = Application.OpenForms.Cast(Of Form)().Single(Function(f) f.Text.StartsWith("Nucleus felhasználói segédlet"))
            Dim text = CType(help.Controls.Find("HelpText", True).Single(), RichTextBox)
            ' The page text arrives after the window opens, so the test waits until the text box
            ' is no longer empty.
            Dialogs.WaitFor(Function() text.Text <> "")
            pages.Add(help.Text & ": " & text.Text)
            help.Close()
            ' The release-notes window opened by VerInfo is handled as a dialog answer; its text
            ' is recorded as the second page.
            Dialogs.Answer(Sub(f)
                               pages.Add(f.Text & ": " & f.Controls.Find("HelpText", True).Single().Text)
                               f.Close()
                           End Sub)
            Click(co.MainMenu, "VerInfo")
        End Using
        ' Pages are asserted in the order they were recorded: the help page first, then the
        ' release notes.
        Assert.Matches("(?s)^Nucleus felhasználói segédlet - On-line segítség: .*Nucleus Kommunikátor", pages(0))
        Assert.Matches("(?s)^Változások a Nucleus MD \(CO\) programban - 1.0.0.0: .*Az első kiadás.", pages(1))
    End Sub

    <Fact>
    Public Sub CO23_Exit_AsksBeforeLeaving()
        Dialogs.Reset()
        Dim co = BeginCO()
        ' Leaving ends the program (and the test run): the question is answered No.
        Dialogs.Answer(DialogResult.No)
        Click(co.MainMenu, "Exit")
        Assert.Contains(Dialogs.Messages, Function(m) m.Contains("Biztos, hogy ki akar lépni a programból?"))
        Assert.True(co.MainMenu.Visible)
    End Sub

    <Fact>
    Public Sub CO24_TAJCheck_StoresTheLoginSuspendsAndShowsTheConsole()
        Dialogs.Reset()
        Dim co = BeginCO()
        ' Two typed answers, the user name and then the password, for the two prompts raised by
        ' the menu entry.
        Dialogs.TypeIn("OBVN-12345USER", "titok")
        Click(co.MainMenu, "TAJELL_PWD")
        Assert.Equal({"OBVN-12345USER", "titok"}, {App.DBConn.GetConfig("OjoteUSR"), App.DBConn.GetConfig("OjotePWD")})
        Dim console = CType(App.AppForms.TAJKonzol, TAJCheckConsole)
        ' The checks log in as the doctor with the password typed.
        Assert.Equal({"OBVN-12345USER", "titok"}, {console.User, console.Pwd})
        ' The exam sheet's unchecked TAJ, clicked, is checked at NEAK and the answer shown on it; a sheet opened later shows it too.
        Using neak As New NEAKService.NEAKService(0, "OBVN-12345USER", "titok", {"222 222 220;Z;1"})
            ' Points the TAJ checks at the local service. That service knows one insured TAJ, so
            ' the second employee gets the "no valid insurance" answer.
            App.DBConn.SetConfig("OjoteURL", neak.Url)
            Dim employer = COData.Employer(co, "Gyár Kft.")
            COData.Employee(employer, "Kiss", "Éva", "1980.02.02", "222 222 220")
            COData.Employee(employer, "Nagy", "Ilona", "1985.03.03", "333 333 330")
            ' Each tuple holds the search name, the sheet caption and the label text expected
            ' after the check.
            For Each e In {("Kiss", "Kiss Éva", "Biztosítási jogviszony rendben"), ("Nagy", "Nagy Ilona", "Nincs érvényes biztosítási jogviszony!")}
                Dim sheet = COData.OpenFor(co, "Btn0306", e.Item1, e.Item2)
                Dim label = sheet.FindPanel("GYOGYSZERELES").GetControl("_TAJELL")
                Assert.Equal("A TAJ ellenőrzés nem sikerült", label.Text)
                ' Clicking the label starts the check; the answer comes back asynchronously, so
                ' the label is polled with WaitFor.
                ClickOn(label)
                Assert.True(Dialogs.WaitFor(Function() label.Text = e.Item3))
                sheet.Close()
            Next
            ' The check's result is stored in the TAJ table, with Valid 1 for the insured TAJ.
            Assert.Equal(1L, CLng(App.DBConn.RunScalarQry("SELECT Valid FROM TAJ WHERE TAJ='222 222 220'")))
            ' A newly opened sheet must show the stored result without clicking again.
            Dim again = COData.OpenFor(co, "Btn0306", "Kiss", "Kiss Éva")
            Assert.Equal("Biztosítási jogviszony rendben", again.FindPanel("GYOGYSZERELES").GetControl("_TAJELL").Text)
            again.Close()
        End Using
        Click(co.MainMenu, "TAJELL_OFF")
        Assert.True(console.Suspended)
        Click(co.MainMenu, "TAJELL_STATUS")
        Assert.True(console.Visible)
        ' Hidden so the console does not stay visible into later tests.
        console.Hide()
    End Sub

    <Fact>
    Public Sub CO27_MasterDataTakeOver_TakesOverTheEmployeesWithTheirEmployer()
        Dialogs.Reset()
        Dim source = OtherDatabase()
        ' The employer and both employees are written before BeginCO; these are the records that
        ' the take-over must carry over.
        Dim employer = App.DBConn.RunSqlAddRecord("Munkaltato", 1, "Gyár Kft.", 0, 0, "<Record NEV=""Gyár Kft."" />")
        App.DBConn.RunSqlCmd($"INSERT INTO Kartonok (RecordID,Root,Type,DateOpen,ExtraID,Status) VALUES ({employer},{employer},'Munkáltató','20200101',0,0)")
        COData.Employee(employer, "Kiss", "Éva", "1980.02.02", "222 222 220")
        COData.Employee(employer, "Nagy", "Ilona", "1985.03.03", "333 333 330")
        Dim co = BeginCO()
        Dim log = RunImport(co, "TORZSA", "Adatbázis fájl kiválasztása...", Sub(d) PickFile(d, source))
        ' The log names each employee with the TAJ digits only, without spaces; two employees give
        ' "Átvett páciensek: 2".
        Assert.Contains("Kiss Éva (222222220): átvéve.", log)
        Assert.Contains("Kész. Átvett páciensek: 2.", log)
        Dim root = DataModel.Person.GetID("333333330")
        Assert.Equal("Nagy Ilona", DataModel.Person.GetPerson(root, True).Nev)
        ' The taken-over employee's card points by ExtraID to the employer record, whose key is
        ' the employer's name.
        Assert.Equal("Gyár Kft.", App.DBConn.RunScalarQry($"SELECT D.RecordKey FROM Kartonok K INNER JOIN Data D ON D.ID=K.ExtraID WHERE K.Root={root}"))
    End Sub

    <Fact>
    Public Sub CO28_ExcelImport_AddsTheRowsEmployeesAtTheEmployer()
        Dialogs.Reset()
        Dim co = BeginCO()
        Dim employer = COData.Employer(co, "Gyár Kft.")
        Dim csv = Path.Combine(App.AppDataFolder, "dolgozok.csv")
        File.WriteAllLines(csv, {"TAJSZAM;CSALADI_NEV;KERESZTNEV;SZUL_IDO;NEM;BEOSZTAS",
                                  "222 222 220;Kiss;Éva;1980.02.02;N;Lakatos",
                                  "333 333 330;Nagy;Ilona;1985.03.03;2;Raktáros",
                                  "123 456 789;Hibás;Taj;1990.01.01;1;Portás"}, Text.Encoding.UTF8)
        Dim log = RunImport(co, "EXCIMP", "Fájl kiválasztása és importálás...", Sub(d) PickFile(d, csv))
        Assert.Contains("4. sor: hibás TAJ szám (123 456 789), kihagyva.", log)
        Assert.Contains("Kész. Felvett dolgozók: 2 / 3.", log)
        Dim root = DataModel.Person.GetID("333333330")
        Assert.Equal("Raktáros", App.DBConn.GetRecordKey(root, "Beosztas"))
        ' The imported employee's card row links through ExtraID to the employer that already
        ' existed.
        Assert.Equal(employer, CLng(App.DBConn.RunScalarQry($"SELECT ExtraID FROM Kartonok WHERE Root={root}")))
        ' The imported employee's card shows the row's personal data.
        Dim card = COData.OpenFor(co, "Btn02", "Nagy", "Törzskarton")
        ' The sex code 2 from the row is shown on the card as "2 - Nő".
        Assert.Equal({"Nagy", "1985.03.03", "2 - Nő", "333 333 330"}, {"CSALADI_NEV", "SZUL_IDO", "NEM", "TAJSZAM"}.Select(Function(c) card.GetControlValue("SZEMADAT", c)).ToArray())
        card.Close()
    End Sub

    <Fact>
    Public Sub CO29_DocumentImport_ArchivesTheEmployeesScans()
        Dialogs.Reset()
        Dim co = BeginCO()
        Dim root = COData.Employee(COData.Employer(co, "Gyár Kft."), "Kiss", "Éva", "1980.02.02", "222 222 220")
        Dim folder = Path.Combine(App.AppDataFolder, "scan")
        Directory.CreateDirectory(folder)
        ' The file name starts with the TAJ digits; the text after the underscore, "laborlelet",
        ' becomes the document's description.
        File.WriteAllText(Path.Combine(folder, "222222220_laborlelet.pdf"), "%PDF-1.4 lelet")
        ' A file with no TAJ prefix cannot be matched to anyone and must stay in place.
        File.WriteAllText(Path.Combine(folder, "ismeretlen.pdf"), "%PDF-1.4")
        RunImport(co, "DOKIMP", "Mappa beolvasása...", Sub(d) PickFolder(d, folder))
        Assert.Equal("laborlelet", CStr(App.DBConn.RunScalarQry($"SELECT Description FROM Dokumentumok WHERE Root={root}")))
        ' A matched scan is moved into the Beolvasva subfolder.
        Assert.True(File.Exists(Path.Combine(folder, "Beolvasva", "222222220_laborlelet.pdf")))
        Assert.True(File.Exists(Path.Combine(folder, "ismeretlen.pdf")))
        ' The card's document list shows the scan's day, type and description.
        Dim card = COData.OpenFor(co, "Btn02", "Kiss", "Törzskarton")
        Dim docs = CType(card.Controls.Find("_DOKUMENTUMOK", True).Single(), Controls.nedTableView).TableControl
        ' The card's document table holds exactly one row: its third column is the description and
        ' its first is the import day.
        Assert.Equal("laborlelet", docs.Items.Cast(Of ListViewItem).Single().SubItems(2).Text)
        Assert.Equal(Today.ToString("yyyy.MM.dd"), docs.Items(0).Text)
        card.Close()
    End Sub

End Class
