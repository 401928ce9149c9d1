' Drives the MD front end's card-free administrative menu entries end to end. Each test clears the
' scripted dialogs, starts the front end with BeginMD, and seeds rows directly through App.DBConn.
' It then queues answers for the modal windows the entry will open, clicks the entry, and checks
' both what was offered on screen and what was stored. Every test closes the main menu's windows
' in a Finally block, so a failed assertion does not leave forms open for the next test. RunImport
' scripts an import window together with its file picker, and NewPatient writes the set of records
' that make up one patient.
Imports Nucleus

''' <summary>
''' MD jobs of the Funkciók and Nővér menus that need no card (MD 37–44), begun behind the
''' licence gate and run from their menu entries.
''' </summary>
Public Class MDAdminTests

    <Fact>
    Public Sub MD37_SwitchPractice_MakesTheChosenPracticeTheUsers()
        ' Reset comes first in every test, so answers or messages left by an earlier test cannot
        ' be consumed or asserted here.
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            ' Adds a second practice with number 2. The text the dialog is expected to offer is
            ' built from this record's attributes: Azonosito, then " - ", then Rendeles, then
            ' "(Telepules, Cimsor)", which gives the string asserted below.
            App.DBConn.RunSqlAddRecord("Szolgltato", 2, "E98765432", 0, 0, "<Record Azonosito=""E98765432"" Rendeles=""Ortopédia"" Telepules=""Szeged"" Cimsor=""Kő utca 2."" OTHAzon=""654321"" />")
            Dim offered As String = Nothing
            ' The answer must be queued before the click, because the menu entry opens its choice
            ' dialog while Click runs. The handler records the text of every control named OPT2,
            ' then presses the first one.
            Dialogs.Answer(Sub(f)
                               offered = String.Join("|", f.Controls.Find("OPT2", True).Select(Function(c) c.Text))
                               CType(f.Controls.Find("OPT2", True)(0), Button).PerformClick()
                           End Sub)
            Click(md.MainMenu, "CHGREND")
            Assert.Equal("E98765432 - Ortopédia (Szeged, Kő utca 2.)", offered)
            ' Choosing OPT2 must switch both the user's practice number and the loaded provider
            ' data to the seeded record.
            Assert.Equal(2, App.LoggedInUser.Praxis)
            Assert.Equal("E98765432", App.SzolgaltatoAdatok.Azonosito)
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD38_DataImport_TakesOverThePatientsOfAnotherDatabaseAndConvertsTheirPrescriptions()
        Dialogs.Reset()
        ' The patient and prescription written between here and BeginMD are what the import is
        ' expected to take over from source.
        Dim source = OtherDatabase()
        Dim root = NewPatient("Minta", "Mária", "111 111 110", "1950.01.01")
        ' The prescription is seeded as a pipe-separated string. After the import it is expected
        ' as XML attributes, with "1x1" reappearing as DOZIS, so the import converts the format
        ' rather than copying the text.
        App.DBConn.RunSqlAddRecord("Recept", 1, "200000011", root, root, "2|x|2|1x1|1|I10|40")
        Dim md = BeginMD()
        Try
            ' Needed before the import, because the converted prescription is expected to carry a
            ' drug name (GYOGYSZER_NEV) that the seeded string does not hold.
            TakeOverUpdates("Nucleus.MD.update.xml")                  ' the drug database the update site ships
            Dim log = RunImport(md, "DATAIMP", source)
            Assert.Contains("Minta Mária (111111110): átvéve.", log)
            ' The lookup and the log both use the TAJ without spaces, although it was seeded as
            ' "111 111 110". The patient is found by the digits alone.
            Dim newRoot = DataModel.Person.GetID("111111110")
            Assert.Equal("Minta Mária", DataModel.Person.GetPerson(newRoot, True).Nev)
            Dim recept = CStr(App.DBConn.RunScalarQry($"SELECT XML FROM Data WHERE RecordType='Recept' AND Root={newRoot}"))
            Assert.Contains("DOZIS=""1x1""", recept)
            Assert.Contains("JOGCIM=""ALT""", recept)
            Assert.Contains("BETEG_NEV=""Minta Mária""", recept)
            Assert.Contains("GYOGYSZER_NEV=""ALGOPYRIN 500 MG TABLETTA""", recept)
            Assert.Contains("NAPI_MENNY=""1""", recept)
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD39_ScreeningImport_TakesOverTheScreeningsWithTheirPatients()
        Dialogs.Reset()
        Dim source = OtherDatabase()
        ' Each source patient gets one screening: a SZURNAPLO record, a SUMMARY hung under that
        ' record's ID, and a SZURES1 row in Kartonok opened on the same day for both.
        For Each p In {("Minta", "Mária", "111 111 110"), ("Teszt", "Tamás", "222 222 220")}
            Dim r = NewPatient(p.Item1, p.Item2, p.Item3, "1950.01.01")
            ' The ID returned here serves as both root and parent of the SUMMARY, so the summary
            ' belongs to the card, not to the patient.
            Dim card = App.DBConn.RunSqlAddRecord("SZURNAPLO", 1, "", r, r, "<Record />")
            App.DBConn.RunSqlAddRecord("SUMMARY", 1, "", card, card, $"<Record OSSZEFOGLALO=""{p.Item2} ép"" />")
            App.DBConn.RunSqlCmd($"INSERT INTO Kartonok (RecordID, Root, Type, DateOpen) VALUES ({card}, {r}, 'SZURES1', '20240305')")
        Next
        Dim md = BeginMD()
        Try
            ' Only Minta Mária exists in the target before the import. That is why the log must
            ' mark her screening as "átvéve" and Teszt Tamás's as "átvéve (új páciens)", while
            ' still counting 2 of 2 taken over.
            Dim known = NewPatient("Minta", "Mária", "111 111 110", "1950.01.01")
            Dim log = RunImport(md, "SZURIMP", source)
            Assert.Contains("Minta Mária (111111110), 20240305: átvéve.", log)
            Assert.Contains("Teszt Tamás (222222220), 20240305: átvéve (új páciens).", log)
            Assert.Contains("Kész. Átvett szűrések: 2 / 2.", log)
            ' Teszt Tamás's new root is known only through GetID after the import. For both
            ' patients, the check finds the SZURES1 card and confirms its summary text moved with
            ' it.
            For Each p In {(known, "Mária ép"), (DataModel.Person.GetID("222222220"), "Tamás ép")}
                Dim card = App.DBConn.RunScalarQry($"SELECT RecordID FROM Kartonok WHERE Type='SZURES1' AND Root={p.Item1}")
                Assert.Contains(p.Item2, CStr(App.DBConn.RunScalarQry($"SELECT XML FROM Data WHERE RecordType='SUMMARY' AND Root={card}")))
            Next
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD40_EHRSearch_ListsThePatientsDocuments()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            ' Each extra string describes one document that the signed-in session will answer
            ' with. The search is expected to list them in the given order, identified by their
            ' EID attribute.
            Using s = SignedIn(md.MainMenu, MintaMaria, "EHR;111 111 110;Nev=Ambuláns lap;EID=K1", "EHR;111 111 110;Nev=Zárójelentés;EID=K2")
                Click(md.MainMenu, "EHRDLR")
                ' Single fails if the menu entry opened no eHRComm window or more than one.
                Dim w = Application.OpenForms.OfType(Of EESZT.eHRComm)().Single()
                Try
                    ' The query panel is looked for only on the selected tab of the window's
                    ' single TabControl.
                    Dim p = All(w).OfType(Of TabControl)().Single().SelectedTab.Controls.OfType(Of EESZT.QueryPanel)().Single()
                    p.Term = "111 111 110"
                    PressCaption(p, "Keresés")
                    ' Each list row keeps its answer element in Tag, and the XML axis @EID reads
                    ' the identifier back from it.
                    Assert.Equal({"K1", "K2"}, p.List.Items.Cast(Of ListViewItem)().Select(Function(i) CType(i.Tag, XElement).@EID))
                Finally
                    ' The window is closed in its own Finally, so it goes before the signed-in
                    ' session is disposed even when the assertion fails.
                    w.Close()
                End Try
            End Using
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD41_EBeutaloSearch_ListsThePatientsReferrals()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            ' The same pattern as the EHR search, with referral answers compared by their Bekuldo
            ' attribute instead of an ID.
            Using s = SignedIn(md.MainMenu, MintaMaria, "BEUTALO;111 111 110;Bekuldo=Dr. Küldő;EID=B1", "BEUTALO;111 111 110;Bekuldo=Dr. Más;EID=B2")
                Click(md.MainMenu, "EBEUT")
                Dim w = Application.OpenForms.OfType(Of EESZT.eBeutSearch)().Single()
                Try
                    Dim p = All(w).OfType(Of EESZT.QueryPanel)().Single()
                    p.Term = "111 111 110"
                    PressCaption(p, "Keresés")
                    Assert.Equal({"Dr. Küldő", "Dr. Más"}, p.List.Items.Cast(Of ListViewItem)().Select(Function(i) CType(i.Tag, XElement).@Bekuldo))
                Finally
                    w.Close()
                End Try
            End Using
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD42_AssistingDoctor_TheNurseChoosesTheDoctorSheWorksFor()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            ' These two list rows are what the doctor choice offers, each shown as "Code - Value".
            App.DBConn.RunSqlCmd("INSERT INTO Lists (Name, Code, Value) VALUES ('Ellenjegyzők', '12345', 'Dr. Teszt Elek'), ('Ellenjegyzők', '54321', 'Dr. Másik Orvos')")
            ' The nurse logs in (a 'Nover' record) and the start gives her the Nővér menu's entry.
            App.DBConn.RunSqlAddRecord("Nover", 1, "Nővér Nóra", 0, 0, "<Record />")
            App.LoggedInUser = New UserInfo("Nővér Nóra")
            ' The nurse entry is added only after LoggedInUser has become the nurse, handing
            ' AddNoverItems the DCTRSEL item taken from md.
            md.MainMenu.AddNoverItems({CType(Field(md, "DCTRSEL"), DevComponents.DotNetBar.BaseItem)})
            Dim offered As String() = Nothing
            Dialogs.Answer(Sub(f)
                               ' Collecting every button's text, not just the options, makes the
                               ' exact array comparison below also prove that no other buttons are
                               ' present.
                               offered = All(f).OfType(Of Button)().Select(Function(b) b.Text).ToArray()
                               CType(f.Controls.Find("OPT2", True)(0), Button).PerformClick()
                           End Sub)
            Click(md.MainMenu, "DOCSL")
            Assert.Equal({"12345 - Dr. Teszt Elek", "54321 - Dr. Másik Orvos"}, offered)
            ' OPT2 is the second offered doctor, so the represented doctor's code becomes 54321.
            Assert.Equal("54321", App.LoggedInUser.RepresentedOrvos)
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD43_DORStatement_NamesThePatientAndTheDoctor()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Patient("Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
            ' Opened by the override of the master card's eProfile box, which asks for the statement.
            Dim master = CardFor(md, "Btn02", "Torzskarton")
            Dialogs.Answer(Sub(f) ButtonOf(f, "DÖR nyilatkozat").PerformClick())
            CType(master.FindPanel("EPROFIL").GetControl("BREAKGL"), CheckBox).Checked = True
            ' Written from an exam sheet's Új irat.
            Dim sheet = CardFor(md, "Btn0301", "VizsgalatiLap")
            ' The sheet is saved before the template is picked and Új irat is pressed, which
            ' produces the second statement.
            Press(sheet, "BtnSave")
            PickTemplate("rtf_dornyil")
            Press(sheet, "_UJIRAT")
            Dim docs = Application.OpenForms.OfType(Of RTFDocument)().ToList()
            ' Exactly two documents prove both routes opened one. Each must name the patient, the
            ' spaced TAJ, and doctor 12345.
            Assert.Equal(2, docs.Count)
            For Each doc In docs
                Dim text = Box(doc).Text
                Assert.Contains("Nyilatkozat a DÖR rendelkezések felülbírálásáról", text)
                Assert.Contains("Páciens neve: Minta Mária", text)
                Assert.Contains("TAJ száma: 111 111 110", text)
                Assert.Contains("Orvos: Dr. Teszt Elek, pecsétszám: 12345", text)
            Next
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD71_EESZTTaskQueue_SendsTheQueuedCatalogueEntryAndClosesIt()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Dim root = NewPatient("Minta", "Mária", "111 111 110", "1950.01.01")
            ' A minimal exam sheet plus its Kartonok row dated today in yyyyMMdd form, so the
            ' queued task has a real sheet and patient behind it.
            Dim lap = App.DBConn.RunSqlAddRecord("VizsgalatiLap", 1, "1", root, root, "<Record ELL_TIP=""Első vizsgálat"" />")
            App.DBConn.RunSqlCmd($"INSERT INTO Kartonok (RecordID, Root, Type, DateOpen) VALUES ({lap}, {root}, 'VizsgalatiLap', '{Today:yyyyMMdd}')")
            ' The sheet's catalogue entry waits in the queue (saved while not signed in to EESZT).
            Assert.True(EESZT.EESZTService.QueueTask("KS", lap, 0))
            Using s = SignedIn(md.MainMenu, MintaMaria)
                ' Signing in sends the queue; the entry's success, with no sheet open, closes it.
                Assert.True(Dialogs.WaitFor(Function() EESZT.EESZTService.EESZTTask("KE", lap, True)))
                ' The session must have received KS and then KE, in that order. The first
                ' submission's Record must carry the patient's TAJ in its spaced form.
                Assert.Equal({"KS", "KE"}, s.Submissions.Select(Function(t) t.@Type))
                Assert.Equal("111 111 110", s.Submissions.First().Element("Record").@TAJ)
            End Using
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD72_WatchdogAndCloudLog_TheConnectionIsWatchedAndTheFunctionsUseReported()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Using site As New WebSite.WebSite(0, App.AppDataFolder)
                ' Pointing CloudLogURL at the local site makes the menu call's report land where
                ' CloudLog can read it back.
                App.DBConn.SetConfig("CloudLogURL", site.CloudLogUrl)
                ' The import window is simply closed; only the report of the call matters here.
                Dialogs.Answer(Sub(f) f.Close())
                Click(md.MainMenu, "DATAIMP")
                Assert.True(Dialogs.WaitFor(Function() site.CloudLog().Any(Function(r) r("Text") = "DATAIMP funkció meghívása")))
                ' Single also proves the call was reported exactly once.
                Assert.Equal("MD", site.CloudLog().Single()("FrontEnd"))
            End Using
            ' The watchdog's minutely check shows the database connection on its light.
            Dim watch = CType(GetType(NucleusMenubar).GetField("_watchDog", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(md.MainMenu), Timer)
            Assert.True(watch.Enabled)
            GetType(Timer).GetMethod("OnTick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(watch, {EventArgs.Empty})
            ' The DBCN item on the status strip shows LimeGreen after a tick that finds the
            ' connection working.
            Dim light = md.MainMenu.Controls.OfType(Of StatusStrip)().Single().Items("DBCN")
            Assert.Equal(Drawing.Color.LimeGreen, light.BackColor)
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    ''' <summary>Runs the menu entry's import window as a user does (its button, the source database picked); returns the window's log.</summary>
    Private Shared Function RunImport(md As Global.Nucleus.NucleusMD, entry As String, source As String) As String
        ' Captured by the handler below; it stays Nothing if the import window never opens.
        Dim log As String = Nothing
        ' The outer answer handles the import window. Inside it, a second answer is queued for the
        ' file dialog the import button opens. The click is posted with BeginInvoke, so it runs
        ' only after the handler has returned.
        Dialogs.Answer(Sub(f)
                           Dialogs.Answer(Sub(fd) PickFile(fd, source))
                           f.BeginInvoke(Sub()
                                             ' The first button of the first FlowLayoutPanel
                                             ' starts the import. Because the log is read straight
                                             ' after PerformClick, the import has to finish within
                                             ' that click.
                                             f.Controls.OfType(Of FlowLayoutPanel).First().Controls.OfType(Of Button).First().PerformClick()
                                             log = f.Controls.OfType(Of TextBox).First().Text
                                             f.Close()
                                         End Sub)
                       End Sub)
        Click(md.MainMenu, entry)
        Return log
    End Function

    ''' <summary>A patient as the master card stores one: the root, the personal data, the TAJ link.</summary>
    Private Shared Function NewPatient(family As String, given As String, taj As String, born As String) As Long
        ' The Regiszter record is written with root 0, then updated so its Root equals its own ID.
        ' The patient's other records use that ID as their root.
        Dim root = App.DBConn.RunSqlAddRecord("Regiszter", 1, "1", 0, 0, "<Record />")
        App.DBConn.RunSqlCmd($"UPDATE Data SET Root={root} WHERE ID={root}")
        App.DBConn.RunSqlAddRecord("SzemAdatok", 1, $"{family} {given}", root, root, $"<Record CSALADI_NEV=""{family}"" KERESZTNEV=""{given}"" SZUL_IDO=""{born}"" NEM=""2 - Nő"" TAJSZAM=""{taj}"" />")
        ' The TAJ is stored exactly as given, with spaces, and is also written into the SzemAdatok
        ' record. Only the master card's Kartonok row is added.
        App.DBConn.RunSqlCmd($"INSERT INTO TAJ (Root, TAJ) VALUES ({root}, '{taj}')")
        App.DBConn.RunSqlCmd($"INSERT INTO Kartonok (RecordID, Root, Type, DateOpen) VALUES ({root}, {root}, 'Törzskarton', '{Today:yyyyMMdd}')")
        Return root
    End Function

End Class
