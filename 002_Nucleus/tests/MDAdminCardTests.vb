' Drives the MD jobs on the patient's cards end to end: each test opens the card or exam sheet
' through the main menu, sets controls, presses the card's buttons and then checks the database
' rows, the open windows, printed PDFs and, where a sign-in stub is used, the EESZT submissions it
' recorded. Every test runs inside a Try whose Finally closes all windows through the main menu.
' Dialog answers are registered through Dialogs before the press that raises the dialog. Where no
' public entry exists, protected event methods are invoked by reflection to stand in for mouse and
' keyboard input. The private helpers seed records in the same layout the program stores them.
Imports telroZo.Nucleus.EESZT

''' <summary>
''' MD jobs on the cards (MD 45–70), begun behind the licence gate: the patient's card or sheet is
''' opened from the menu as a user opens it and the job is run by the card's button.
''' </summary>
Public Class MDAdminCardTests

    ''' <summary>A new exam sheet of Minta Mária, opened from the menu.</summary>
    Private Shared Function NewSheet(md As Global.Nucleus.NucleusMD, ByRef root As Long) As nedForm
        ' The root is passed on ByRef, so after the call the caller holds the record ID of the
        ' patient the sheet belongs to; most tests put it into their SQL WHERE clauses.
        Return NewCard(md, "Btn0301", "VizsgalatiLap", root)
    End Function

    ''' <summary>Fills the next panel dialog with the values and presses its OK.</summary>
    Private Shared Sub FillDialog(ParamArray values As (Name As String, Value As String)())
        ' Registers a handler for the next dialog, so FillDialog has to be called before the press
        ' that opens it. The handler casts the form to PanelDialog, sets each control by name and
        ' clicks the form's AcceptButton, which makes the dialog return as though OK were pressed.
        ' A dialog of another type fails the cast inside the handler.
        Dialogs.Answer(Sub(f)
                           Dim p = CType(f, PanelDialog).GetDialogPanel()
                           For Each v In values
                               p.SetControlValue(v.Name, v.Value)
                           Next
                           CType(f.AcceptButton, Button).PerformClick()
                       End Sub)
    End Sub

    <Fact>
    Public Sub MD45_SaveChart_StoresTheVisitAndSendsItsCatalogueEntry()
        ' Each test clears the dialog helper first and starts the program through BeginMD. The
        ' Finally block's CloseAll runs even when an assertion throws, so the next test does not
        ' start with this test's windows still open.
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            ' The object returned by SignedIn stays alive for the whole Using block, and its
            ' Submissions are read as XML elements, matched by their Type attribute. Tests that
            ' check what reached EESZT have to keep their presses inside this block.
            Using s = SignedIn(md.MainMenu, MintaMaria)
                Dim root As Long
                Dim sheet = NewSheet(md, root)
                sheet.FindPanel("PANASZ").SetControlValue("PANASZOK", "Fejfájás")
                Press(sheet, "BtnSave")
                ' A card row is looked up by the pair of RecordID and Root, so a row of the right
                ' ID under another patient would not satisfy this check.
                Assert.Equal("VizsgalatiLap", App.DBConn.RunScalarQry($"SELECT Type FROM Kartonok WHERE RecordID={sheet.RecID} AND Root={root}"))
                ' WaitFor is used instead of a single check because the KS task finishes after the
                ' press returns. EESZTTask is read here as reporting whether the KS task of this
                ' record has completed.
                Assert.True(Dialogs.WaitFor(Function() EESZTService.EESZTTask("KS", sheet.RecID, True)))
                ' Single also proves the save sent exactly one KS entry. The entry's Record
                ' element has to carry the same NAPLOSORSZAM that the sheet shows in its
                ' BETEGFORGNAPLO panel.
                Assert.Equal(sheet.GetControlValue("BETEGFORGNAPLO", "NAPLOSORSZAM"), s.Submissions.Single(Function(t) t.@Type = "KS").Element("Record").@NAPLOSORSZAM)
            End Using
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD46_BackDatedEntry_SavesTheVisitOnTheDayGiven()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Dim root As Long
            Dim sheet = NewSheet(md, root)
            ' The date and time dialog is answered before _BT2 opens it. Worked example:
            ' "2024.03.05" and "10:30" have to come out as DateOpen "20240305" on the card row,
            ' Created 2024-03-05 10:30:00 on the Data record, and a window title ending in
            ' "2024.03.05 10:30".
            FillDialog(("DATUM", "2024.03.05"), ("TIME", "10:30"))
            Press(sheet, "_BT2")
            Assert.Equal("20240305", App.DBConn.RunScalarQry($"SELECT DateOpen FROM Kartonok WHERE RecordID={sheet.RecID} AND Root={root}"))
            Assert.Equal(New Date(2024, 3, 5, 10, 30, 0), CDate(App.DBConn.RunScalarQry($"SELECT Created FROM Data WHERE ID={sheet.RecID}")))
            Assert.EndsWith("2024.03.05 10:30", sheet.Text)
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD57_Vaccinations_AddsTheVaccinationToTheMasterCard()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            ' Patient creates the test patient and returns its root ID. This test needs no sheet,
            ' only the master card.
            Dim root = Patient("Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
            ' One vaccination already exists before the card opens, so after one more is added the
            ' panel's list has to hold 2 rows and the stored XML has to hold both.
            App.DBConn.RunSqlAddRecord("Oltasok", 1, "Oltások", root, 0, "<Record><List Name=""OLTASOK""><ListItem DATUM=""2020.10.01"" Oltóanyag=""Influvac"" OLT_A_SZ=""A1"" Megjegyzés="""" /></List></Record>")
            Dim master = CardFor(md, "Btn02", "Torzskarton")
            ' The vaccination dialog is answered ahead of time. Turn brings the VEDOOLTASOK panel
            ' forward before _UJOLTAS is pressed, so the button is reached the way a user would
            ' reach it.
            FillDialog(("DATUM", "2024.03.05"), ("Oltóanyag", "Tetanus"), ("OLT_A_SZ", "T42"))
            Turn(master.FindPanel("VEDOOLTASOK"))
            Press(master, "_UJOLTAS")
            Assert.Contains("Oltóanyag=""Tetanus""", App.DBConn.GetDataXML(root, "Oltasok"))
            Dim list = CType(master.FindPanel("VEDOOLTASOK").GetControl("_OLTASOK"), ListView)
            Assert.Equal(2, list.Items.Count)
            ' Every sub-item of every row is searched, so the check does not depend on the column
            ' in which the list shows the vaccine's name.
            Assert.Contains(list.Items.Cast(Of ListViewItem)(), Function(i) i.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Any(Function(x) x.Text = "Tetanus"))
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD58_ChronicDiseases_TheSheetsDiagnosisJoinsThePatientsChronicDiseases()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Dim root As Long
            Dim sheet = NewSheet(md, root)
            Dim diag = CType(sheet.FindPanel("DIAGNOZIS").GetControl("DIAGNOZIS"), ListView)
            ' _KRONFELV works on the selected diagnosis row, which is why the new row is selected
            ' as it is added. The Yes registered next answers the confirmation question the button
            ' asks.
            diag.Items.Add(New ListViewItem({"", "Magasvérnyomás", "I10"})).Selected = True
            Dialogs.Answer(DialogResult.Yes)
            Press(sheet, "_KRONFELV")
            Assert.Contains("BNO=""I10""", App.DBConn.GetDataXML(root, "KronBetegs"))
            ' The same diagnosis again is refused.
            Dialogs.Answer(DialogResult.Yes)
            ' The second press offers the same I10 code again. The only check is that the refusal
            ' text appears among the collected dialog messages; the earlier Contains on the XML
            ' still holds.
            Press(sheet, "_KRONFELV")
            Assert.Contains(Dialogs.Messages, Function(m) m.Contains("már szerepel a krónikus diagnózisok között"))
            ' The open master card shows the past disease taken while it is open, and the reopened card both lists.
            Dim card = CardFor(md, "Btn02", "Torzskarton")
            diag.Items.Clear()
            diag.Items.Add(New ListViewItem({"", "Asthma", "J4590"})).Selected = True
            Dialogs.Answer(DialogResult.Yes)
            Press(sheet, "_KORFELV")
            ' The BNO column is found by its key rather than by its position, so the same lambda
            ' reads both the KOR_BETEGSEGEK and the KRON_BETEGSEGEK lists, where the panel name
            ' also serves as the list control's name.
            Dim bnos = Function(f As nedForm, p As String) CType(f.FindPanel(p).GetControl(p), ListView).Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(i.ListView.Columns.IndexOfKey("BNO")).Text).ToArray()
            Assert.Equal({"J4590"}, bnos(card, "KOR_BETEGSEGEK"))
            card.Close()
            card = CardFor(md, "Btn02", "Torzskarton")
            ' After reopening, the chronic list holds only I10 and the past list holds only J4590.
            ' The two presses therefore filed the same sheet's diagnoses into separate lists.
            Assert.Equal({"I10"}, bnos(card, "KRON_BETEGSEGEK"))
            Assert.Equal({"J4590"}, bnos(card, "KOR_BETEGSEGEK"))
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD69_PatientCalendar_ListsAndAddsThePatientsEvents()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Dim root As Long
            Dim sheet = NewSheet(md, root)
            ' One event is written straight through a PraxisCalendar, a week ahead at 09:00 and
            ' tied to the patient's root, so the patient calendar has to list an event it did not
            ' create itself.
            Call New PraxisCalendar(Nothing).AddEvent(Today.AddDays(7).AddHours(9), 0, "Kontroll", root)
            Dim shown As String() = Nothing
            ' The calendar window is driven by its controls: the single date picker is set to
            ' today 10:30 (10.5 hours after midnight), the text is typed and "Új esemény" clicked.
            ' The handler then copies column 1 of the event list before closing the window.
            Dialogs.Answer(Sub(f)
                               Dim bar = f.Controls.OfType(Of FlowLayoutPanel)().Single()
                               bar.Controls.OfType(Of DateTimePicker)().Single().Value = Today.AddHours(10.5)
                               bar.Controls.OfType(Of TextBox)().Single().Text = "Laborvizsgálat"
                               bar.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Új esemény").PerformClick()
                               shown = f.Controls.OfType(Of ListView)().Single().Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(1).Text).ToArray()
                               f.Close()
                           End Sub)
            Press(sheet, "_NAPTAR")
            ' The two events are sorted before they are compared, so the order in which the window
            ' lists them does not matter.
            Assert.Equal({"Kontroll", "Laborvizsgálat"}, shown.OrderBy(Function(x) x))
            ' Both events end up in Naptar under the root: the one added directly and the one
            ' added from the dialog.
            Assert.Equal(2L, CLng(App.DBConn.RunScalarQry($"SELECT COUNT(*) FROM Naptar WHERE Root={root}")))
            ' The practice calendar shows the day's event at its time, with the patient.
            Click(md.MainMenu, "Btn07")
            ' The practice calendar shows only today's events, so Single succeeds only if the
            ' event a week ahead is left out. Columns 0, 2 and 3 carry the time, the text and the
            ' patient's name with birth date.
            Dim ev = CType(Field(App.AppForms.Naptar, "_events"), ListView).Items.Cast(Of ListViewItem)().Single()
            Assert.Equal({"10:30", "Laborvizsgálat", "Minta Mária (1950.01.01)"}, {ev.SubItems(0).Text, ev.SubItems(2).Text, ev.SubItems(3).Text})
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    ''' <summary>A prescription of the drug on the saved sheet, as the prescription window stores one (Data 'Recept', Receptek 'T').</summary>
    Private Shared Function Prescription(sheet As nedForm, drug As String) As Long
        ' Writes the Data record of type Recept under the sheet's ExtraID as root and the sheet's
        ' RecID as parent. It then adds the Receptek row that points back to it through RecordID,
        ' with type 'T', status 0 and FromID equal to the sheet. The value returned is the ID of
        ' the Receptek row, not of the Data record, and callers use it as the reference of the RS
        ' and RR tasks and in WHERE ID= lookups.
        Dim id = App.DBConn.RunSqlAddRecord("Recept", 1, "123456789", sheet.ExtraID, sheet.RecID, $"<Recept TTT=""123456789"" GYOGYSZER_NEV=""{drug}"" MENNYISEG=""1"" DOZIS=""3x1"" RCPT_TYPE=""T"" />")
        Return App.DBConn.DBClient.RunSqlCmdID("INSERT INTO Receptek (RecordID, Root, Parent, Type, Status, FromID, Nap) VALUES (@ID, @Root, @P, 'T', 0, @P, 0)", "@ID", id, "@Root", sheet.ExtraID, "@P", sheet.RecID)
    End Function

    <Fact>
    Public Sub MD52_Prescribing_StoresTheDrugOnTheSheet()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Dim root As Long
            Dim sheet = NewSheet(md, root)
            ' The sheet is saved first so it has a RecID to which the prescription can be attached
            ' as parent.
            Press(sheet, "BtnSave")
            Turn(sheet.FindPanel("GYOGYSZERELES"))
            ' The prescription window is filled by control name: the four fields are set through
            ' the form's Controls collection, and its only "Mentés" button is clicked.
            Dialogs.Answer(Sub(f)
                               For Each v In {("TTT", "123456789"), ("GYOGYSZER_NEV", "Algopyrin 500 mg tabletta"), ("MENNYISEG", "1"), ("DOZIS", "3x1")}
                                   f.Controls(v.Item1).Text = v.Item2
                               Next
                               f.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Mentés").PerformClick()
                           End Sub)
            Press(sheet, "_UJAKUT")
            ' The Data record is found by type, patient and parent sheet. Its ID must then also be
            ' the RecordID of a Receptek row of type T under the same sheet, so both stores are
            ' checked.
            Dim id = CLng(App.DBConn.RunScalarQry($"SELECT ID FROM Data WHERE RecordType='Recept' AND Root={root} AND Parent={sheet.RecID}"))
            Assert.Contains("GYOGYSZER_NEV=""Algopyrin 500 mg tabletta""", App.DBConn.GetDataXML($"ID={id}"))
            Assert.Equal("T", App.DBConn.RunScalarQry($"SELECT Type FROM Receptek WHERE RecordID={id} AND Parent={sheet.RecID}"))
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD53_SendPrescriptions_TheSheetsPrescriptionsReachEESZT()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Using s = SignedIn(md.MainMenu, MintaMaria)
                Dim root As Long
                Dim sheet = NewSheet(md, root)
                Press(sheet, "BtnSave")
                ' Two prescriptions are stored directly, so the send has to take up every unsent
                ' prescription of the sheet and not only one made in the window.
                Dim rids = {Prescription(sheet, "Algopyrin 500 mg tabletta"), Prescription(sheet, "Rubophen 500 mg tabletta")}
                Turn(sheet.FindPanel("GYOGYSZERELES"))
                Press(sheet, "_RCPTSEND")
                ' The wait ends only when the RS task of each Receptek row has completed.
                Assert.True(Dialogs.WaitFor(Function() rids.All(Function(r) EESZTService.EESZTTask("RS", r, True))))
                ' The drug names are compared in order, so the submissions have to arrive in the
                ' same order in which the prescriptions were stored.
                Assert.Equal({"Algopyrin 500 mg tabletta", "Rubophen 500 mg tabletta"}, s.Submissions.Where(Function(t) t.@Type = "RS").Select(Function(t) t.Element("Record").Element("Recept").@GYOGYSZER_NEV))
                ' After sending, both Receptek rows carry a Printed value, which is how this check
                ' tells that the send marked them.
                Assert.Equal(2L, CLng(App.DBConn.RunScalarQry($"SELECT COUNT(*) FROM Receptek WHERE Parent={sheet.RecID} AND Printed IS NOT NULL")))
                ' A prescription written after them is printed, the address's two lines one under the other.
                Prescription(sheet, "Nurofen 400 mg tabletta")
                ' The address record is added after the send and before printing, so the printout
                ' has to read the patient's current address. Its postcode, town and street line
                ' must show up in that order in the printed text.
                App.DBConn.RunSqlAddRecord("Lakcim", 1, "Állandó lakcím", root, root, "<Record IR_SZAM=""6720"" HELYSEG=""Szeged"" CIMSOR1=""Kárász u. 5."" />")
                ' The time is taken before the press so that PrintedPdf considers only output
                ' produced by this print.
                Dim since = Date.Now
                Press(sheet, "_RCPTPRINT")
                PrintedPdf(since, "Név: Minta Mária TAJ: 111 111 110 Lakcím: 6720 Szeged Kárász u. 5. Szül.: 1950.01.01 Jogcím:", "Nurofen 400 mg tabletta")
            End Using
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD54_RevokeERecept_EESZTMarksThePrescriptionRevoked()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Using s = SignedIn(md.MainMenu, MintaMaria)
                Dim root As Long
                Dim sheet = NewSheet(md, root)
                Press(sheet, "BtnSave")
                Dim rid = Prescription(sheet, "Algopyrin 500 mg tabletta")
                Turn(sheet.FindPanel("GYOGYSZERELES"))
                Press(sheet, "_RCPTSEND")
                ' Revoking needs a prescription EESZT already has, so the RS task is awaited
                ' first.
                Assert.True(Dialogs.WaitFor(Function() EESZTService.EESZTTask("RS", rid, True)))
                ' The revoke window's handler ticks the first listed prescription and registers
                ' the Yes for the confirmation the revoke raises. It posts the press and the close
                ' through BeginInvoke, so they run once the handler has returned and the window is
                ' already showing.
                Dialogs.Answer(Sub(f)
                                   f.Controls.OfType(Of ListView)().Single().Items(0).Checked = True
                                   Dialogs.Answer(DialogResult.Yes)
                                   f.BeginInvoke(Sub()
                                                     PressCaption(f, "Visszavonás")
                                                     f.Close()
                                                 End Sub)
                               End Sub)
                Press(sheet, "_RCPTREVK")
                Assert.True(Dialogs.WaitFor(Function() EESZTService.EESZTTask("RR", rid, True)))
                ' Both task types return the same EID, so the revocation is sent against the
                ' identifier EESZT gave the prescription when it was sent.
                Assert.Equal(EESZTService.EESZTGetEID("RS", rid), EESZTService.EESZTGetEID("RR", rid))
                Assert.Equal(rid.ToString(), s.Submissions.Single(Function(q) q.@Type = "RR").@ID)
                ' The revoked eRecept counts no more, is not offered again, and the sheet's list shows it revoked.
                Assert.True(Dialogs.WaitFor(Function() CLng(App.DBConn.RunScalarQry($"SELECT Status FROM Receptek WHERE ID={rid}")) = -1))
                ' offered starts at -1, so if the revoke window never opens, the assertion below
                ' fails instead of passing on a default 0.
                Dim offered = -1
                Dialogs.Answer(Sub(f)
                                   offered = f.Controls.OfType(Of ListView)().Single().Items.Count
                                   f.Close()
                               End Sub)
                Press(sheet, "_RCPTREVK")
                Assert.Equal(0, offered)
                Dim row = CType(sheet.FindPanel("GYOGYSZERELES").GetControl("_AKT_GYOGYSZ"), telroZo.Common.nedForms.Controls.nedTableView).TableControl.Items(0)
                ' Column 0 of the sheet's current-drug table holds the drug's name and column 2
                ' its status mark, which has to read "V" after the revocation.
                Assert.Equal({"Algopyrin 500 mg tabletta", "V"}, {row.SubItems(0).Text, row.SubItems(2).Text})
            End Using
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD47_PrintVisitDocuments_TheOutpatientSheetShowsTheVisit()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Dim root As Long
            Dim sheet = NewSheet(md, root)
            sheet.FindPanel("PANASZ").SetControlValue("PANASZOK", "Fejfájás")
            Press(sheet, "BtnSave")
            Press(sheet, "BtnPrint")
            ' Single requires printing to open exactly one RTF document.
            Dim doc = Application.OpenForms.OfType(Of RTFDocument)().Single()
            Dim text = Box(doc).Text
            Assert.Contains("Név: Minta Mária", text)
            ' The document has to carry the sheet's own NAPLOSORSZAM, which is read back from the
            ' sheet instead of being fixed in the test.
            Assert.Contains($"Naplósorszám: {sheet.GetControlValue("BETEGFORGNAPLO", "NAPLOSORSZAM")}", text)
            Assert.Contains("Fejfájás", text)
            ' The document is also printed out, and the PDF produced has to contain the name and
            ' the complaint.
            PrintedPdf(PrintOut(doc), "Minta Mária", "Fejfájás")
            Dim master = CardFor(md, "Btn02", "Torzskarton")
            Press(master, "BtnPrint")
            ' Last is taken because the sheet's document is still open; the master card's print is
            ' the newest RTF window. The fresh patient has no drugs recorded, and the printout's
            ' text is checked for the fixed line the card prints in that case.
            Assert.Contains("Minta Mária", Box(Application.OpenForms.OfType(Of RTFDocument)().Last()).Text)
            Assert.Contains("Nincs állandó gyógyszer.", Box(Application.OpenForms.OfType(Of RTFDocument)().Last()).Text)
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD48_SendDocumentsToEHR_TheSavedOutpatientSheetReachesEESZT()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Using s = SignedIn(md.MainMenu, MintaMaria)
                Dim root As Long
                Dim sheet = NewSheet(md, root)
                Press(sheet, "BtnSave")
                Press(sheet, "BtnPrint")
                Dim doc = Application.OpenForms.OfType(Of RTFDocument)().Single()
                ' Saving the printed document is what starts the ES task. It is keyed by the
                ' sheet's RecID, not by the document.
                SaveDocument(doc)
                Assert.True(Dialogs.WaitFor(Function() EESZTService.EESZTTask("ES", sheet.RecID, True)))
                Dim sent = s.Submissions.Single(Function(t) t.@Type = "ES").Element("Record")
                Assert.Equal("111 111 110", sent.@TAJ)
                ' The Document element's ArchiveFile ends in .pdf, so what is sent is the archived
                ' PDF of the document.
                Assert.EndsWith(".pdf", sent.Element("Document").@ArchiveFile)
            End Using
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD49_CloseCase_ClosesThePhysiotherapyCaseAndItsCatalogueEntry()
        Dialogs.Reset()
        Dim md = BeginMD()
        ' The specialty code and the ForceEESZT setting are set before EESZTInit is run again,
        ' because the start reads the setting. In this order the physiotherapy card's save sends a
        ' KS entry.
        App.SzolgaltatoAdatok.Szakmakod = "5700"
        ' The practice sends every visit to the eKatalógus (the start reads the setting).
        App.DBConn.SetConfig("ForceEESZT", "true")
        Run(md, "EESZTInit")
        Try
            Using s = SignedIn(md.MainMenu, MintaMaria)
                Patient("Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
                Dim fizio = CardFor(md, "Btn0321", "FIZIO1")
                ' Saving the case card sends its catalogue entry; the close below needs that entry
                ' to exist.
                Press(fizio, "BtnSave")
                Assert.True(Dialogs.WaitFor(Function() EESZTService.EESZTTask("KS", fizio.RecID, True)))
                Dialogs.Answer(DialogResult.Yes)
                Press(fizio, "_LEZAR")
                ' After the Yes to the close question, the card row's Status becomes 2 and the
                ' card's XML gets TAVDAT set to today in yyyy.MM.dd form. The closing KE task is
                ' then awaited on the same RecID.
                Assert.Equal(2, CInt(App.DBConn.RunScalarQry($"SELECT Status FROM Kartonok WHERE RecordID={fizio.RecID}")))
                Assert.Contains($"TAVDAT=""{Today:yyyy.MM.dd}""", App.DBConn.GetDataXML($"ID={fizio.RecID}"))
                Assert.True(Dialogs.WaitFor(Function() EESZTService.EESZTTask("KE", fizio.RecID, True)))
            End Using
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    ''' <summary>An earlier exam sheet of the patient, as a saved sheet is stored (its record and card row).</summary>
    Private Shared Function EarlierSheet(root As Long) As Long
        ' Stores a sheet the way a save leaves it: a Data record with a fixed NAPLOSORSZAM and a
        ' Kartonok row dated today in yyyyMMdd form with ExtraID 1. The Data ID it returns is the
        ' reference of the KS tasks that follow.
        Dim id = App.DBConn.RunSqlAddRecord("VizsgalatiLap", 1, "261201001", root, 0, "<Record NAPLOSORSZAM=""261201001"" ELL_TIP=""Első vizsgálat"" />")
        App.DBConn.RunSqlCmd($"INSERT INTO Kartonok (RecordID, Root, Type, DateOpen, ExtraID) VALUES ({id}, {root}, 'VizsgalatiLap', '{Today:yyyyMMdd}', 1)")
        Return id
    End Function

    <Fact>
    Public Sub MD50_EKatalogusUpkeep_ResendsTheVisitsCatalogueEntry()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Using s = SignedIn(md.MainMenu, MintaMaria)
                Dim root = Patient("Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
                Dim lap = EarlierSheet(root)
                Dim table As Controls.nedTableView = Nothing
                ' Closes any open master card and opens a fresh one, turns to MEGJELENESEK and
                ' selects its only row, which is the earlier sheet. The table variable is
                ' reassigned on each reopen, so mark always reads the card opened last.
                Dim reopen = Sub()
                                 Application.OpenForms.OfType(Of nedForm)().SingleOrDefault(Function(f) f.ResourceName = "Torzskarton")?.Close()
                                 Dim master = CardFor(md, "Btn02", "Torzskarton")
                                 Turn(master.FindPanel("MEGJELENESEK"))
                                 table = CType(master.FindPanel("MEGJELENESEK").GetControl("_MEGJELENESEK"), Controls.nedTableView)
                                 table.TableControl.Items.Cast(Of ListViewItem)().Single().Selected = True
                             End Sub
                ' Reads the EESZT mark of the selected visit record as text: "X" once its
                ' catalogue entry has been sent, empty once it has been deleted.
                Dim mark = Function() CType(table.SelectedRecord, Global.telroZo.Nucleus.Common.DataModel.EESZTRec).EESZT.Value.ToString()
                reopen()
                TableTool(table, "eKatalógus bejegyzés (újra)küldése")
                ' The resend acts on the selected row, so it has to raise a KS task for the
                ' earlier sheet's ID with that sheet's NAPLOSORSZAM.
                Assert.True(Dialogs.WaitFor(Function() EESZTService.EESZTTask("KS", lap, True)))
                Assert.Equal("261201001", s.Submissions.Single(Function(t) t.@Type = "KS").Element("Record").@NAPLOSORSZAM)
                ' A deleted entry loses its mark, on the open and the reopened card, and is catalogued again.
                reopen()
                Assert.Equal("X", mark())
                TableTool(table, "eKatalógus bejegyzés törlése")
                ' The mark is awaited on the card that is still open, which checks that the
                ' deletion refreshes it without a reopen. The reopen below checks that it is
                ' stored.
                Assert.True(Dialogs.WaitFor(Function() mark() = ""))
                reopen()
                Assert.Equal("", mark())
                TableTool(table, "eKatalógus bejegyzés (újra)küldése")
                ' Two completed KS tasks must exist for the same sheet after the deletion, the
                ' first send and this one, so a deleted entry can be sent again.
                Assert.True(Dialogs.WaitFor(Function() CInt(App.DBConn.RunScalarQry($"SELECT COUNT(*) FROM EESZTTasks WHERE TaskType='KS' AND Status=1 AND RefID={lap}")) = 2))
            End Using
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD51_EProfil_TheNewEntryReachesThePatientsEProfile()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            ' The extra string given to SignedIn seeds the patient's profile with one entry, which
            ' the downloaded profile must show next to the new one.
            Using s = SignedIn(md.MainMenu, MintaMaria, "PROFIL;111 111 110;Kategoria=Krónikus betegség;Nev=Asztma")
                Patient("Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
                Dim master = CardFor(md, "Btn02", "Torzskarton")
                Turn(master.FindPanel("EPROFIL"))
                Dialogs.Answer(Sub(f)
                                   Dim body = f.Controls.OfType(Of FlowLayoutPanel)().Single()
                                   ' Only the second text box of the entry window is filled. The
                                   ' submission is expected to carry the category "Allergia", a
                                   ' value this handler leaves as the window offers it.
                                   body.Controls.OfType(Of TextBox)().ElementAt(1).Text = "Penicillin"
                                   f.Controls.OfType(Of Button)().Single().PerformClick()
                               End Sub)
                Press(master, "_UJEPROFIL")
                Dim sent = s.Submissions.Single(Function(q) q.@Type = "PW")
                Assert.Equal({"Allergia", "Penicillin", "111 111 110"}, {sent.@Kategoria, sent.@Nev, sent.@TAJ})
                ' The profile shown in the panel; one entry taken over and one deleted through their links.
                Dim page = CType(master.FindPanel("EPROFIL").GetControl("EPROFIL"), WebBrowser)
                ' The download is awaited on the WebBrowser's text, because the page fills in
                ' after the press returns.
                Press(master, "_DLNDEPROFIL")
                Assert.True(Dialogs.WaitFor(Function() page.DocumentText.Contains("Penicillin") AndAlso page.DocumentText.Contains("Asztma")))
                ' FollowProfileLink returns a link value whose part after the first underscore is
                ' the EID. The "get" link of the seeded entry has to leave that EID on a PS task,
                ' and the "del" link of the new entry has to send a PX submission with its EID.
                Dim take = FollowProfileLink(page, "Asztma", "get"), delete = FollowProfileLink(page, "Penicillin", "del")
                ' Both tasks are awaited together as two completed rows of type PS or PX.
                Assert.True(Dialogs.WaitFor(Function() CInt(App.DBConn.RunScalarQry("SELECT COUNT(*) FROM EESZTTasks WHERE TaskType IN ('PS', 'PX') AND Status=1")) = 2))
                Assert.Equal(take.Split("_"c)(1), CStr(App.DBConn.RunScalarQry("SELECT EID FROM EESZTTasks WHERE TaskType='PS'")))
                Assert.Equal(delete.Split("_"c)(1), s.Submissions.Single(Function(q) q.@Type = "PX").@EID)
            End Using
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD55_EESZTDrugQueries_ListThePatientsPrescriptionsInEESZT()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            ' Two prescriptions are seeded with the patient's TAJ, so the query window must list
            ' both, in this order, read from the XElement tags of its rows.
            Using s = SignedIn(md.MainMenu, MintaMaria, "RECEPT;111 111 110;GYNEV=Algopyrin;EID=R1", "RECEPT;111 111 110;GYNEV=Rubophen;EID=R2")
                Dim root As Long
                Dim sheet = NewSheet(md, root)
                Turn(sheet.FindPanel("GYOGYSZERELES"))
                TableTool(CType(sheet.FindPanel("GYOGYSZERELES").GetControl("_ALL_GYOGYSZEREK"), Controls.nedTableView), "Gyógyszerfelírások lekérdezése (saját és egyéb szolgáltatók receptjei)")
                Dim w = Application.OpenForms.OfType(Of eHRComm)().Single()
                ' All walks the window's controls. The results are read from the QueryPanel on the
                ' selected tab of the window's only TabControl.
                Dim p = All(w).OfType(Of TabControl)().Single().SelectedTab.Controls.OfType(Of QueryPanel)().Single()
                Assert.Equal({"Algopyrin", "Rubophen"}, p.List.Items.Cast(Of ListViewItem)().Select(Function(i) CType(i.Tag, XElement).@GYNEV))
            End Using
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD56_Referrals_TheSavedReferralReachesEESZT()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            ' Loads the update file so that the institutions the referrals name exist.
            TakeOverUpdates("Nucleus.MD.update.xml")                  ' the institutions the update site ships
            Using s = StandIn(MintaMaria)                             ' signed in to only once two referrals are saved
                Dim root As Long
                Dim sheet = NewSheet(md, root)
                Press(sheet, "BtnSave")
                ' A referral from the sheet's "Új irat"; MD 10: the insert menu's quick fill writes the ticked sections into it.
                Dim write = Function(reason As String, institution As String) As RTFDocument
                                PickTemplate("rtf_Beut")
                                Press(sheet, "_UJIRAT")
                                Dim d = Application.OpenForms.OfType(Of RTFDocument)().Single()
                                Assert.Contains("Név: Minta Mária", Box(d).Text)
                                Dialogs.Answer(Sub(f)
                                                   Dim w = f.Controls.OfType(Of nedFormPanel)().Single()
                                                   w.SetControlValue("P1", "True")
                                                   w.SetControlValue("P1P", "Kolléga")
                                                   w.SetControlValue("P10", "True")
                                                   w.SetControlValue("TOV_OK", reason)
                                                   w.SetControlValue("BNO", "I1000")
                                                   w.SetComboValue("TOV_IR", institution)
                                                   PressCaption(f, "OK")
                                               End Sub)
                                PickMenu(d, "Beszúrás", "Beutaló gyorskitöltés")
                                Return d
                            End Function
                ' Worked example: institution code 010000011 has to end up as the stored
                ' description "Kardiológia" and as the list text for the cardiology department,
                ' while 010000028 maps to the ophthalmology department.
                Dim doc = write("4 - Konzílium", "010000011")
                Assert.Contains("Tisztelt Kolléga,", Box(doc).Text)
                Assert.Contains("Budapest, " & Today.ToString("yyyy.MM.dd"), Box(doc).Text)
                ' The ticked sections are written in, and the complaints heading is expected to
                ' stay out of the text.
                Assert.DoesNotContain("Jelen panaszok:", Box(doc).Text)
                SaveDocument(doc)
                doc.Close()
                Assert.Equal(1L, CLng(App.DBConn.RunScalarQry($"SELECT COUNT(*) FROM Dokumentumok WHERE Root={root} AND ReportName='rtf_Beut'")))
                ' The quick fill's reason, BNO and institution land in the referral's panel: stored and titled.
                Assert.Equal("Kardiológia", CStr(App.DBConn.RunScalarQry($"SELECT Description FROM Dokumentumok WHERE Root={root} AND ReportName='rtf_Beut'")))
                ' The panel data behind the document is found through FormDataRecID. The BNO code
                ' I1000 has to be stored together with its name from the code list.
                Assert.Contains("BNO_NEV=""Hypertension essentielle (primitive)""", CStr(App.DBConn.RunScalarQry($"SELECT F.XML FROM Dokumentumok D INNER JOIN Data F ON F.ID=D.FormDataRecID WHERE D.Root={root}")))
                doc = write("2 - Képalkotó diagnosztika", "010000028")
                SaveDocument(doc)
                doc.Close()
                ' The sheet lists both with their reason and institution, not yet sent; a double click opens one.
                Dim table = CType(sheet.FindPanel("xTOVABBKULDESEK").GetControl("_TOVABBKULDESEK"), Controls.nedTableView), list = table.TableControl
                ' Columns 1, 2 and 3 hold the reason, the institution and the send state; the send
                ' state stays empty because neither referral has been sent yet.
                Assert.Equal({"4 - Konzílium|Semmelweis Egyetem,  Kardiológia|", "2 - Képalkotó diagnosztika|Semmelweis Egyetem,  Szemészet|"},
                             list.Items.Cast(Of ListViewItem)().Select(Function(i) $"{i.SubItems(1).Text}|{i.SubItems(2).Text}|{i.SubItems(3).Text}"))
                ' The ID of the first referral is kept, so the double click, the deletion and the
                ' resend below can all be checked against it.
                Dim first = CType(list.Items(0).Tag, DataModel.TovkuldesRec).ID
                Turn(list)
                list.Items(0).Selected = True
                ' OnMouseDoubleClick is protected, so it is invoked by reflection on the list.
                ' This raises the list's double-click handling as a real click would, and the
                ' document it opens must carry the first referral's record ID.
                GetType(Control).GetMethod("OnMouseDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(list, {New MouseEventArgs(MouseButtons.Left, 2, 2, 2, 0)})
                Assert.Equal(first, Application.OpenForms.OfType(Of RTFDocument)().Single().RecordID)
                Application.OpenForms.OfType(Of RTFDocument)().Single().Close()
                ' Delete: one never sent goes after the question.
                Dim delete = Sub() GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(list, {New KeyEventArgs(Keys.Delete)})
                list.Items(1).Selected = True
                Dialogs.Answer(DialogResult.Yes)
                delete()
                ' After the Yes, the list has to hold only the first referral.
                Assert.Equal({first}, list.Items.Cast(Of ListViewItem)().Select(Function(i) CType(i.Tag, DataModel.TovkuldesRec).ID))
                ' Signed in, a saved referral is sent as an eBeutaló, and the tool bar's resend sends the one saved before, with its document.
                SignIn(md.MainMenu).Close()
                ' Now signed in, saving a newly written referral sends it by itself as a BS
                ' submission carrying the patient's TAJ.
                SaveDocument(write("2 - Képalkotó diagnosztika", "010000028"))
                Assert.True(Dialogs.WaitFor(Function() s.Submissions.Any(Function(t) t.@Type = "BS")))
                Assert.Equal("111 111 110", s.Submissions.Single(Function(t) t.@Type = "BS").Element("Record").@TAJ)
                list.Items(0).Selected = True
                TableTool(table, "eBeutaló (újra)küldése")
                ' The resend is for the selected, earlier referral; its submission is matched by
                ' RefID, and its Document must carry the referral's text.
                Assert.True(Dialogs.WaitFor(Function() s.Submissions.Any(Function(t) t.@Type = "BS" AndAlso t.@RefID = first.ToString())))
                Assert.Contains("Tisztelt Koll", s.Submissions.Single(Function(t) t.@Type = "BS" AndAlso t.@RefID = first.ToString()).Element("Record").Element("Document").@text)
                ' The sent one is deleted only once recalled from EESZT.
                delete()
                ' A referral that has been sent is refused: only the recall message appears, and
                ' both documents remain in the table.
                Assert.Contains(Dialogs.Messages, Function(m) m.Contains("visszahívást követően"))
                Assert.Equal(2L, CLng(App.DBConn.RunScalarQry($"SELECT COUNT(*) FROM Dokumentumok WHERE Root={root} AND ReportName='rtf_Beut'")))
            End Using
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD48_DrugProposal_OffersTheProductsOfItsATCAndReachesEESZT()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            TakeOverUpdates("Nucleus.MD.update.xml")                  ' the drug database the update site ships
            Using s = SignedIn(md.MainMenu, MintaMaria)
                Dim root As Long
                Dim sheet = NewSheet(md, root)
                Press(sheet, "BtnSave")
                PickTemplate("gyjav")
                Press(sheet, "_UJIRAT")
                Dim doc = Application.OpenForms.OfType(Of RTFDocument)().Single()
                ' The ATC code typed into its field; the product's field offers that code's products.
                Box(doc).Select(Box(doc).Text.IndexOf("ATC-kód:") + 10, 0)
                Box(doc).SelectedText = "R03AL01"
                Dim products = RightClick(doc, "Termék:")
                ' Right-clicking the product field offers only the products of the typed ATC code.
                ' The update data gives exactly one product for this code.
                Assert.Equal({"BERODUAL N INHALÁCIÓS AEROSZOL"}, products.Items.Cast(Of String)())
                Dim flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
                ' A double click on the offered product takes it into the document, which the
                ' indication points below depend on.
                GetType(Control).GetMethod("OnDoubleClick", flags).Invoke(products, {EventArgs.Empty})
                ' The EÜ point's field offers the product's indication points; the one picked is written into it.
                Dim points = RightClick(Of ListView)(doc, "EÜ pont:")
                Assert.Equal({"EÜ70 4.", "EÜ90 3."}, points.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text))
                points.Items(1).Selected = True
                ' OnItemActivate is raised on the second point. The field EUP1 then has to hold
                ' exactly that point's text, with padding trimmed.
                GetType(ListView).GetMethod("OnItemActivate", flags).Invoke(points, {EventArgs.Empty})
                Assert.Equal("EÜ90 3.", doc.GetTextField("EUP1").Trim())
                SaveDocument(doc)
                ' Saving the proposal sends an XS submission whose Beteg element carries the
                ' patient's name, next to the TAJ and the chosen product.
                Assert.True(Dialogs.WaitFor(Function() s.Submissions.Any(Function(t) t.@Type = "XS")))
                Dim sent = s.Submissions.Single(Function(t) t.@Type = "XS").Element("Record")
                Assert.Equal({"111 111 110", "Minta Mária"}, {sent.@TAJ, sent.Descendants("Beteg").Single().@Nev})
                Assert.Contains("BERODUAL N INHAL", sent.Element("Document").ToString())
                ' The medical-aid proposal's ISO finder lists the aids by code; the one picked gives the ISO code and the aid.
                PickTemplate("gysejav")
                Press(sheet, "_UJIRAT")
                Dim aid = Application.OpenForms.OfType(Of RTFDocument)().Single(Function(d) d.DocName = "rtf_gysejav")
                Dim aids = RightClick(Of ListView)(aid, "ISO-kód:")
                ' Typing "12030" into the finder's text box narrows the list to the codes that
                ' begin with it; the update data has two.
                aids.Parent.Controls.OfType(Of TextBox)().Single().Text = "12030"
                Assert.Equal({"120303", "120306"}, aids.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text))
                aids.Items(1).Selected = True
                GetType(ListView).GetMethod("OnItemActivate", flags).Invoke(aids, {EventArgs.Empty})
                ' Picking the second code fills the ISO field and the aid's name field.
                Assert.Equal({"120306", "KÖNYÖKMANKÓ, ÁLLÍTHATÓ MAGASSÁGÚ"}, {aid.GetTextField("ISO").Trim(), aid.GetTextField("ISONEV").Trim()})
            End Using
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD59_MasterCardUpkeep_MarksTheDeceasedPatientPassive()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Dim root = Patient("Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
            Dim master = CardFor(md, "Btn02", "Torzskarton")
            ' The status dialog is answered by clicking its OPT1 button, found at any depth. The
            ' card then has to be saved before the PASSZIV value reaches the patient's record.
            Dialogs.Answer(Sub(f) CType(f.Controls.Find("OPT1", True).Single(), Button).PerformClick())
            Press(master, "_STATUSZ")
            Press(master, "BtnSave")
            Assert.Contains("PASSZIV=""Elhunyt""", App.DBConn.GetDataXML($"ID={root}"))
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD59_PatientNote_WrittenOnTheMasterCardIsShownWhenTheCardIsOpenedAgain()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Patient("Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
            Dim master = CardFor(md, "Btn02", "Torzskarton")
            ' The note control is opened with a click, its single text box is written, and the "×"
            ' button closes it. Reopening the card checks that the text was stored.
            Dim note = Find(Of PostitCtl)(master, "POSTIT")
            ClickOn(note)
            All(note).OfType(Of TextBox)().Single().Text = "Hívja vissza a leletért"
            ButtonOf(note, "×").PerformClick()
            master.Close()
            note = Find(Of PostitCtl)(CardFor(md, "Btn02", "Torzskarton"), "POSTIT")
            ClickOn(note)
            Assert.Equal("Hívja vissza a leletért", All(note).OfType(Of TextBox)().Single().Text)
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD59_TAJChange_F4RefusesATakenNumberAndGivesTheCardANewOne()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Dim root = Patient("Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
            Patient("Teszt", "Elek", "1960.01.01", "1 - Férfi", "222 222 220")
            Dim master = CardFor(md, "Btn02", "Torzskarton")
            Dim taj = master.FindPanel("SZEMADAT").GetControl("TAJSZAM")
            ' OnKeyDown is protected, so it is invoked by reflection. F4 on the TAJ field opens
            ' the TAJ dialog, which FillDialog answers before each key press.
            Dim f4 = GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            FillDialog(("TAJSZAM", "222 222 220"))
            f4.Invoke(taj, {New KeyEventArgs(Keys.F4)})
            ' The first number belongs to the second patient, so the last message has to be the
            ' refusal and nothing is written.
            Assert.Contains("már szerepel", Dialogs.Messages.Last())
            FillDialog(("TAJSZAM", "333 333 330"))
            f4.Invoke(taj, {New KeyEventArgs(Keys.F4)})
            ' The TAJ table ends up with only the new number for the root, and the personal data
            ' record carries it as TAJSZAM.
            Assert.Equal({"333 333 330"}, App.DBConn.RunSqlToList($"SELECT TAJ FROM TAJ WHERE Root={root}"))
            Assert.Contains("TAJSZAM=""333 333 330""", App.DBConn.GetDataXML($"Root={root} AND RecordType='SzemAdatok'"))
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD59_Allergies_TheCardsAllergiesShowOnTheSheetAndInAReportBesideATemplateMadeInTheSettings()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            ' The text template is made in the settings first, so the F2 menu later in the test
            ' has it to offer.
            MakeTemplate(md.MainMenu, "RTFSablonok", "Kontroll", "Kontroll egy hónap múlva.")
            Patient("Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
            Dim master = CardFor(md, "Btn02", "Torzskarton")
            Dim allergies = master.FindPanel("ALLERGIAK")
            Turn(allergies)
            ' A click below a list's rows opens a new row, where the allergy is typed.
            AddRow(allergies.FindListView("GYOGYSZ_ALLERGIAK"), "Metamizol")
            AddRow(allergies.FindListView("ALT_ALLERGIAK"), "Parlagfű")
            Press(master, "BtnSave")
            master.Close()
            ' The next exam sheet shows the drug-allergy warning; F2 in its questionnaire's text offers "Allergiák listája", which lists both.
            Dim sheet = CardFor(md, "Btn0301", "VizsgalatiLap")
            Turn(sheet.FindPanel("GYOGYSZERELES"))
            ' The drug allergy stored on the card makes the warning control visible on the next
            ' sheet's drug panel.
            Assert.True(sheet.FindPanel("GYOGYSZERELES").GetControl("_GYOGYSZALLERG").Visible)
            Press(sheet, "BtnSave")
            Press(sheet, "_FINDRISC")
            Dim text = CType(Application.OpenForms.OfType(Of telroZo.Common.nedReports.nedReportForm)().Single().GetReportElement("BETEG"), RichTextBox)
            ' F2Pick opens the F2 menu in the report's text box and picks an entry. The allergy
            ' list has to insert both allergies.
            F2Pick(text, "Allergiák listája")
            Assert.Contains("Parlagfű", text.Text)
            Assert.Contains("Metamizol", text.Text)
            ' MD 68: F2's templates offer the one made in the settings, and its text is inserted.
            F2Pick(text, "Szöveg sablonok ...", "Kontroll")
            Assert.Contains("Kontroll egy hónap múlva.", text.Text)
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD60_PatientDocuments_ScansADocumentInAndDeletesOne()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Dim root = Patient("Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
            Dim earlier = IO.Path.Combine(App.AppDataFolder, "zarojelentes.pdf")
            IO.File.WriteAllText(earlier, "%PDF-1.4")
            ' One document is archived before the card opens, so the table below holds two rows
            ' after the scan and one after the deletion.
            App.AddFileToArchive(root, 0, earlier, "Zárójelentés", "Kórházi zárójelentés", "2024.03.05", 0)
            Dim scanned = IO.Path.Combine(App.AppDataFolder, "lelet.pdf")
            IO.File.WriteAllText(scanned, "%PDF-1.4")
            Dim master = CardFor(md, "Btn02", "Torzskarton")
            Turn(master.FindPanel("DOKUMENTUMOK"))
            ' The three dialogs of the scan are answered in the order they come: the file is
            ' picked, the type is chosen with OPT3, and the last dialog is accepted.
            Dialogs.Answer(Sub(f) PickFile(f, scanned))
            Dialogs.Answer(Sub(f) Press(f, "OPT3"))           ' its type: Lelet
            Dialogs.Answer(Sub(f) CType(f.AcceptButton, Button).PerformClick())
            Press(master, "_DOKSCAN")
            Dim table = CType(master.FindPanel("DOKUMENTUMOK").GetControl("_DOKUMENTUMOK"), Controls.nedTableView)
            Assert.Equal(2, table.TableControl.Items.Count)
            ' The scanned document is stored with its file name without extension as its
            ' description.
            Assert.NotNull(App.DBConn.RunScalarQry($"SELECT ArchiveFile FROM Dokumentumok WHERE Root={root} AND Description='lelet'"))
            table.TableControl.Items.Cast(Of ListViewItem)().Single(Function(i) i.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Any(Function(x) x.Text = "Kórházi zárójelentés")).Selected = True
            Press(master, "_DOKDEL")
            ' Only the earlier document is selected before _DOKDEL, so the scanned one has to be
            ' all that remains.
            Assert.Equal({"lelet"}, App.DBConn.RunSqlToList($"SELECT Description FROM Dokumentumok WHERE Root={root}"))
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD61_EmailFindings_TheVisitsFindingGoesToThePatient()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            ' A local mail server is started for the test. Its POP3 and SMTP ports are written
            ' into the CommClient setting together with the sender's account, separated by |.
            Using server As New MailServer.MailServer(IO.Path.Combine(App.AppDataFolder, "mail"), 0, 0)
                App.DBConn.SetConfig("CommClient", $"127.0.0.1|{server.Pop3Port}|{server.SmtpPort}|rendelo@example.hu|titok|-")
                Dim root As Long
                Dim sheet = NewSheet(md, root)
                Press(sheet, "BtnSave")
                App.DBConn.RunSqlAddRecord("Elerhet", 1, "Elérhetőség", root, root, "<Record EMAIL=""minta.maria@example.hu"" />")
                Dim finding = IO.Path.Combine(App.AppDataFolder, "ultrahang.pdf")
                IO.File.WriteAllText(finding, "%PDF-1.4 ultrahang")
                ' The finding is archived under the sheet's RecID, so the send has to pick up the
                ' sheet's own documents.
                App.AddFileToArchive(root, sheet.RecID, finding, "Lelet", "Ultrahang lelet", Today.ToString("yyyy.MM.dd"), 0)
                Press(sheet, "_LELETKULD")
                ' The server is expected to hold exactly one message. It has to name the patient's
                ' e-mail address, carry a PDF part, and contain the file's bytes in Base64.
                Dim mail = IO.File.ReadAllText(server.Messages().Single())
                Assert.Contains("minta.maria@example.hu", mail)
                Assert.Contains("application/pdf", mail)
                Assert.Contains(Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("%PDF-1.4 ultrahang")), mail)
                Assert.Contains(Dialogs.Messages, Function(m) m.Contains("A leleteket elküldtük."))
            End Using
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD70_DataEntryAids_TheBMIIsComputedAHighBloodPressureMarkedAndTheHearingAndAidsShown()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Dim root As Long
            Dim sheet = NewSheet(md, root)
            Dim p = sheet.FindPanel("VIZSGALATOK")
            p.GetControl("MAGASSAG").Text = "170"
            p.GetControl("TESTSULY").Text = "85"
            ' Worked example: 85 kg at 170 cm gives 85 / 1.7 / 1.7 = 29.41, shown as "29.4". The
            ' height is taken in centimetres and divided by 100.
            Assert.Equal((85 / 1.7 / 1.7).ToString("0.0"), p.GetControlValue("BMI"))
            ' The vital signs are checked as they are typed, in the fields' fixed forms.
            For Each t In {"1", "16", "165", "165/9", "165/95"}
                p.GetControl("VERNYOMAS").Text = t
            Next
            Assert.Equal(Drawing.Color.Yellow, p.GetControl("VERNYOMAS").BackColor)
            ' A slash typed after a two-digit value goes past the form's slash: "95/60" stays as typed.
            Dim nf = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
            Dim bp = CType(p.GetControl("VERNYOMAS"), TextBox)
            bp.Text = ""
            ' Key presses are raised through the protected OnKeyPress one character at a time into
            ' an empty box, caret at 0. The typed slash must not add a second one, so "95/60"
            ' stays as typed apart from spaces, and the box stays white.
            bp.SelectionStart = 0
            For Each c In "95/60"
                GetType(Control).GetMethod("OnKeyPress", nf).Invoke(bp, {New KeyPressEventArgs(c)})
            Next
            Assert.Equal("95/60", bp.Text.Replace(" ", ""))
            Assert.Equal(Drawing.Color.White, bp.BackColor)
            p.GetControl("PULZUS").Text = "5"
            p.GetControl("PULZUS").Text = "55"
            ' A pulse of 55 turns the field red. Typing "5" first again reproduces the typed
            ' sequence.
            Assert.Equal(Drawing.Color.Red, p.GetControl("PULZUS").BackColor)
            ' The temperature is written with the current culture's decimal separator, so that
            ' 38.6 is read as a number on any machine setting.
            Dim sep = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
            p.GetControl("LAZ").Text = "3"
            p.GetControl("LAZ").Text = "38" & sep & "6"
            Assert.Equal(Drawing.Color.Red, p.GetControl("LAZ").BackColor)
            ' The weight keeps its decimals as typed and its fixed form as it is left: a gap after the first digits goes to the front.
            p.GetControl("TESTSULY").Text = "63" & sep & "5"
            ' OnValidated stands in for leaving the field, which applies the fixed form: "63" then
            ' the separator then "5" becomes " 63,5" with a leading space. The BMI becomes 63.5 /
            ' 1.7 / 1.7 = 21.97, shown as "22.0".
            GetType(Control).GetMethod("OnValidated", nf).Invoke(p.GetControl("TESTSULY"), {EventArgs.Empty})
            Assert.Equal(" 63" & sep & "5", p.GetControlValue("TESTSULY"))
            Assert.Equal((63.5 / 1.7 / 1.7).ToString("0.0"), p.GetControlValue("BMI"))
            ' The audiogram draws the threshold typed into its list; the certificate's dates follow its box.
            Dim aud = CType(sheet.FindPanel("AUDIOMETR").GetControl("AUDADAT"), nedListView)
            ' Row 3 of the audiogram's list is edited in column 1 through the protected BeginEdit
            ' and EndEdit. The graph's point with frequency 1000 has to get 20 as its first value,
            ' out of the 7 points it holds.
            GetType(nedListView).GetMethod("BeginEdit", nf).Invoke(aud, {aud.Items(3), 1})
            aud.EditBox.Text = "20"
            GetType(nedListView).GetMethod("EndEdit", nf).Invoke(aud, {True})
            Dim points = CType(Field(sheet.FindPanel("AUDIOMETR").GetControl("_AUDGRAF"), "_points"), List(Of Tuple(Of Double, Double?, Double?)))
            Assert.Equal(7, points.Count)
            Assert.Equal(20.0, points.Single(Function(t) t.Item1 = 1000).Item2.Value)
            Dim iga = sheet.FindPanel("IGAZOLAS")
            ' The box enables the date fields: when ticked the start date is enabled, and when
            ' unticked the end date is disabled.
            CType(iga.GetControl("IGA_TAVOL"), CheckBox).Checked = True
            Assert.True(iga.GetControl("IGA_TOL").Enabled)
            CType(iga.GetControl("IGA_TAVOL"), CheckBox).Checked = False
            Assert.False(iga.GetControl("IGA_IG").Enabled)
            ' A double click on a medical aid shows its data from the drug database.
            App.DBConn.RunSqlCmd("INSERT INTO GYOGYSZ (OEP_TTT, OEP_NEV) VALUES ('100000001', 'JÁRÓKERET ALUMÍNIUM')")
            Dim gyse = CType(sheet.FindPanel("GYSE").GetControl("GYSELIST"), Controls.nedTableView).TableControl
            Turn(gyse)
            gyse.Items.Insert(0, New ListViewItem({"Járókeret", "100000001", "1"})).Selected = True
            GetType(Control).GetMethod("OnMouseDoubleClick", nf).Invoke(gyse, {New MouseEventArgs(MouseButtons.Left, 2, 2, 2, 0)})
            Assert.Contains("JÁRÓKERET ALUMÍNIUM", PopupControl().Controls(0).Text)
            PopupHost().Close()
            ' F1 lists the codes holding the typed text (up to two characters in the BNO finder), no chapter or category rows; the pick takes the typed text's place and is kept: J45 and I1 in the sheet's diagnosis cells, K29 in the CT/MR card's BNO field.
            Dim f1 = Sub(box As Control, code As String)
                         GetType(Control).GetMethod("OnKeyDown", nf).Invoke(box, {New KeyEventArgs(Keys.F1)})
                         Dim popup = PopupControl()
                         Dim items = popup.Controls.OfType(Of ListView).Single().Items.Cast(Of ListViewItem)
                         Assert.DoesNotContain(items, Function(i) i.Text.Length < 5)
                         items.First(Function(i) i.Text.StartsWith(code)).Selected = True
                         Run(popup, "Pick")
                     End Sub
            Dim diag = sheet.FindPanel("DIAGNOZIS").FindListView("DIAGNOZIS")
            Dim row = diag.AddEmptyRow()
            GetType(nedListView).GetMethod("BeginEdit", nf).Invoke(diag, {row, diag.ColumnIndexOf("BNO")})
            diag.EditBox.Text = "J45"
            f1(diag.EditBox, "J4590")
            ' Enter ends the cell edit and keeps the picked code. Worked example: typing "J45" and
            ' picking J4590 fills both the BNO cell and the name cell.
            GetType(Control).GetMethod("OnKeyDown", nf).Invoke(diag.EditBox, {New KeyEventArgs(Keys.Enter)})
            Assert.Equal({"J4590", "Asthme, sans précision"}, {row.SubItems(diag.ColumnIndexOf("BNO")).Text, row.SubItems(diag.ColumnIndexOf("BNO_NEV")).Text})
            row = diag.AddEmptyRow()
            GetType(nedListView).GetMethod("BeginEdit", nf).Invoke(diag, {row, diag.ColumnIndexOf("BNO")})
            diag.EditBox.Text = "I1"
            f1(diag.EditBox, "I10")
            GetType(Control).GetMethod("OnKeyDown", nf).Invoke(diag.EditBox, {New KeyEventArgs(Keys.Enter)})
            ' With only "I1" typed, the item starting with I10 is picked, and the cell stores the
            ' full code I1000 with its name.
            Assert.Equal({"I1000", "Hypertension essentielle (primitive)"}, {row.SubItems(diag.ColumnIndexOf("BNO")).Text, row.SubItems(diag.ColumnIndexOf("BNO_NEV")).Text})
            Dim fin = CardFor(md, "Btn0302", "CTMR").FindPanel("OEPFINA")
            fin.GetControl("BNO").Text = "K29"
            ' The CT/MR card's BNO field is a plain control, so no Enter is needed. The pick
            ' writes the code into BNO and the name into BNO_NEV.
            f1(fin.GetControl("BNO"), "K2900")
            Assert.Equal({"K2900", "Gastrite hémorragique aiguë"}, {fin.GetControlValue("BNO"), fin.GetControlValue("BNO_NEV")})
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD68_Questionnaires_TheFindriscQuestionnaireTakesTheSheetsMeasuresAndIsStored()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Dim root As Long
            Dim sheet = NewSheet(md, root)
            Dim p = sheet.FindPanel("VIZSGALATOK")
            p.GetControl("MAGASSAG").Text = "170"
            p.GetControl("TESTSULY").Text = "90"
            p.GetControl("DEREKKORF").Text = "100"
            ' The sheet is saved before the questionnaire is opened, so the stored report can be
            ' tied to the sheet as its parent.
            Press(sheet, "BtnSave")
            Press(sheet, "_FINDRISC")
            Dim report = Application.OpenForms.OfType(Of telroZo.Common.nedReports.nedReportForm)().Single()
            ' 76 years: 4 points, BMI 31.1: 3 points, a woman's waist of 100 cm: 4 points.
            Assert.Equal({"4", "3", "4"}, {"PT1", "PT2", "PT3"}.Select(Function(n) report.GetReportElement(n).Text))
            Assert.Equal("Minta Mária", report.GetReportElement("BETEG").Text.Trim())
            ' The answers ticked give the total: 4 + 3 + 4 + 2 + 1 + 0 + 5 + 3.
            For Each tick In {"P4-2", "P5-1", "P6-0", "P7-5", "P8-3"}
                ClickOn(report.GetReportElement(tick))
            Next
            ' Worked example: the three computed points 4 + 3 + 4 = 11 plus the ticked answers 2 +
            ' 1 + 0 + 5 + 3 = 11 gives the total 22.
            Assert.Equal("22", report.GetReportElement("PTOSSZ").Text)
            SaveDocument(report)
            ' The stored report is found as the FINDRISC2 document under the sheet, and its data
            ' record must hold the computed PT2.
            Dim rep = App.DBConn.RunScalarQry($"SELECT ReportRecordID FROM Dokumentumok WHERE Root={root} AND Parent={sheet.RecID} AND ReportName='FINDRISC2'")
            Assert.Contains("PT2=""3""", App.DBConn.GetDataXML($"ID={rep}"))
            ' The still-open sheet lists it among its documents.
            Dim docs = CType(sheet.FindPanel("DOKUMENTUMOK").GetControl("_DOKUMENTUMOK"), Controls.nedTableView).Rows
            ' The sheet's document table is read as records, and it has to list the report with
            ' its type and description.
            Assert.Equal({"Egyéb dokumentum|FINDRISC2"}, docs.Cast(Of DataModel.Kartonok.DokumentumRec)().Select(Function(d) $"{d.Tipus.Value}|{d.Leiras.Value}"))
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD44_PatientCaller_RegistersCallsAndServesThePatient()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Using caller As New PatientCaller.PatientCaller(0)
                ' The practice works with the caller (its address as the start reads it).
                App.DBConn.SetConfig("BHivoURL", caller.Url)
                SetField(md, "Behivo", caller.Url)
                Patient("Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
                Choose("Minta")
                Click(md.MainMenu, "Btn02")
                ' Registering the call for the doctor code 12345 at 10:30 puts the patient into
                ' that doctor's queue as number 00001.
                FillDialog(("ORVOS", "12345 - Dr. Teszt Elek"), ("IDOPONT", "10:30"))
                Press(Card("Torzskarton"), "_CALLREG")
                Assert.True(Dialogs.WaitFor(Function() caller.Queue("12345").SequenceEqual({"00001"})))
                Dim sheet = CardFor(md, "Btn0301", "VizsgalatiLap")
                Dialogs.Answer(DialogResult.Yes)
                ' After the Yes, the sheet's call button calls number 00001. Saving the sheet then
                ' moves that number to serving.
                Press(sheet, "_PACCALL")
                Assert.True(Dialogs.WaitFor(Function() caller.Called("12345") = "00001"))
                Press(sheet, "BtnSave")
                Assert.True(Dialogs.WaitFor(Function() caller.Serving("12345") = "00001"))
            End Using
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD66_ERadReportImport_TheRadiologistsReportFillsTheExam()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Dim studies = IO.Path.Combine(App.AppDataFolder, "vizsgalatok.xml")
            ' The stub serves its studies from a file. The file is written only after the exam is
            ' saved, because the study's Accn has to be the VIZSGID the save gave the exam.
            Using erad As New ERadService.ERadService(0, studies, "erad", "erad")
                App.DBConn.SetConfig("eRad IFACE", erad.Url)
                Patient("Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
                Dim ctmr = CardFor(md, "Btn0302", "CTMR")
                Press(ctmr, "BtnSave")
                Dim accn = ctmr.GetControlValue("VIZSGADATOK", "VIZSGID")
                Call New XElement("Studies", New XElement("Study", New XAttribute("Accn", accn), New XAttribute("Date", "2026-03-05 10:30"), New XAttribute("UID", "1.2.3"),
                                                          New XAttribute("Status", "F"), New XAttribute("Doctor", "777 Dr. Radiológus"),
                                                          New XElement("ObservationResult", "Koponya CT: eltérés nem látható."), New XElement("Impression", "Negatív"))).Save(studies)
                Press(ctmr, "_ERAD")
                Assert.Equal("Koponya CT: eltérés nem látható.", ctmr.GetControlValue("VIZSGADATOK", "LELET"))
                ' Worked example: the study date "2026-03-05 10:30" is split into the date field
                ' "2026.03.05" and the time field "10:30".
                Assert.Equal({"2026.03.05", "10:30"}, {ctmr.GetControlValue("VIZSGADATOK", "VIZSGDAT"), ctmr.GetControlValue("VIZSGADATOK", "VIZSGTIME")})
                ' The radiologist's impression is saved with the exam.
                Press(ctmr, "BtnSave")
                ' The impression is not among the fields shown. After a second save it has to be
                ' stored on the exam's Diagnozis record.
                Assert.Contains("_ORVOSIVELEMENY=""Negatív""", App.DBConn.GetDataXML($"Parent={ctmr.RecID} AND RecordType='Diagnozis'"))
            End Using
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD67_Invoicing_TheVisitIsInvoicedToThePatient()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            ' The practice's price of a visit.
            App.DBConn.RunSqlCmd("UPDATE SzlaCikkAr SET DefAr=12000 WHERE Megnevezes='Vizsgálat'")
            Dim root As Long
            Dim sheet = NewSheet(md, root)
            Press(sheet, "BtnSave")
            Press(sheet, "_SZAMLA")
            ' The invoice table is expected to hold only this invoice, read as ID, buyer, gross
            ' total and fulfilment date. Its item row is then found by the invoice ID.
            Dim szla = App.DBConn.RunSqlToRow("SELECT ID, VevoNev, BruttoTotal, Teljesites FROM SzlaSzamlak")
            Assert.Equal("Minta Mária", szla(1))
            Assert.Equal(12000.0, CDbl(szla(2)))
            Assert.Equal(Today, CDate(szla(3)).Date)
            Assert.Equal("Vizsgálat", App.DBConn.RunScalarQry($"SELECT Megnevezes FROM SzlaTetelsor WHERE SzamlaId={szla(0)}"))
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD65_Laboratory_ThePatientsResultsShowByDay()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Dim root As Long
            Dim sheet = NewSheet(md, root)
            For Each r In {("2026.03.01", "5.4"), ("2026.06.01", "6.1")}
                ' Two glucose results are stored under two record keys, March and June. The lab
                ' window has to merge them into one row.
                App.DBConn.RunSqlAddRecord("Labor", 1, r.Item1, root, root, $"<Record><List Name=""LABORLIST""><ListItem VIZSGALAT=""Glükóz"" ERTEK=""{r.Item2}"" MEGYS=""mmol/l"" /></List></Record>")
            Next
            Press(sheet, "_LABOR")
            Dim lab = Application.OpenForms.OfType(Of LaborForm)().Single()
            Dim row = CType(lab.Grid.DataSource, DataTable).Rows.Cast(Of DataRow)().Single()
            ' The row's columns are the test name followed by the values with their unit, the June
            ' value 6.1 ahead of the March value 5.4.
            Assert.Equal({"Glükóz", "6.1 mmol/l", "5.4 mmol/l"}, row.ItemArray.Select(Function(v) CStr(v)))
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    ''' <summary>The practice becomes a gynaecology practice (specialty 04, exam sheet version 51), as its settings and the start make it.</summary>
    Private Shared Sub Femina()
        ' The specialty code, the flag, the stored sheet version and the runtime version are all
        ' set, because the start would otherwise have set them from the settings.
        App.SzolgaltatoAdatok.Szakmakod = "0400"
        App.IsFemina = True
        App.DBConn.RunSqlCmd("UPDATE Config SET Version=51 WHERE ConfigPar='VizsgalatiLap'")
        App.VizsgLapVersion = 51
    End Sub

    <Fact>
    Public Sub MD62_MD18_CytologyOnSheets_TheRequestGetsItsSampleNumberAndDocumentAndTheLogPrintsItsData()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            ' Femina runs after BeginMD, so it overrides what the start set.
            Femina()
            Dim root As Long
            Dim sheet = NewSheet(md, root)
            Press(sheet, "BtnSave")
            Turn(sheet.FindPanel("ONKOCYT"))
            sheet.FindPanel("ONKOCYT").SetControlValue("UTMENS", "2026.11.20")
            ' The sample date is relative to today, so the smear number's year follows the date
            ' the request is taken.
            Dim minta = Today.AddDays(-2)                                   ' sampled two days ago
            sheet.FindPanel("ONKOCYT").SetControlValue("MINTA", minta.ToString("yyyy.MM.dd"))
            Press(sheet, "_BT1")
            Dim p = sheet.FindPanel("ONKOCYT")
            ' The request gets sample number 1 and the doctor code 12345. Worked example: the
            ' smear number is built as doctor code / sample year / sample number, for instance
            ' 12345/2026/1.
            Assert.Equal({"1", minta.ToString("yyyy.MM.dd"), "12345"}, {p.GetControlValue("AZON"), p.GetControlValue("MINTA"), p.GetControlValue("ORVOS")})
            Assert.Contains("AZON=""1""", App.DBConn.GetDataXML(sheet.RecID, "OnkoCyt"))
            ' The sheet's list and the patient's master card list the request with its smear number.
            Dim kenet = $"12345/{minta.Year}/1"
            Assert.Equal({kenet}, CType(p.GetControl("_ONKOCYT"), ListView).Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(3).Text))
            Dim onko = CType(CardFor(md, "Btn02", "Torzskarton").FindPanel("ONKOCYTOLOGIA").GetControl("_ONKOCYT"), ListView)
            ' The master card's list is checked as column 2 and column 3 joined, which is the
            ' sample number followed by the smear number.
            Assert.Equal({"1" & kenet}, onko.Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(2).Text & i.SubItems(3).Text))
            Dim doc = Application.OpenForms.OfType(Of RTFDocument)().Single()
            Assert.Contains("Név: Minta Mária", Box(doc).Text)
            ' The request's data typed into its fields (a mark as X), printed with the sample's last menstruation.
            For Each v In {("Partus:", "2"), ("Terhes (X):", "X"), ("Fogamzásgátlás (X):", "X"), ("IUD (X):", "X")}
                ' Each value is typed one character after its label, which places it in the field
                ' that follows the label.
                Box(doc).Select(Box(doc).Text.IndexOf(v.Item1) + v.Item1.Length + 1, 0)
                Box(doc).SelectedText = v.Item2
            Next
            ' The PDF has to carry the sample date, the last menstruation typed on the sheet and
            ' the typed partus value.
            PrintedPdf(PrintOut(doc), $"Mintavétel ideje: {minta:yyyy.MM.dd}", "Utolsó menstruáció: 2026.11.20", "Partus: 2")
            ' The oncocytology log prints the request in the Szalay list (szalai.tx) and the narrowed list (cytonarrow.tx).
            CType(Field(doc, "_save"), ToolStripButton).PerformClick()
            ' The sheet's list, refreshed, opens the stored request with a double click.
            doc.Close()
            ' The list is refreshed with _CYTREF after the document is closed. A double click on
            ' the first row then has to open the request with the values typed into it.
            Press(sheet, "_CYTREF")
            Dim list = CType(p.GetControl("_ONKOCYT"), ListView)
            list.Items(0).Selected = True
            GetType(Control).GetMethod("OnDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(list, {EventArgs.Empty})
            Assert.Contains("Partus: 2", Box(Application.OpenForms.OfType(Of RTFDocument)().Single()).Text)
            Click(md.MainMenu, "Btn0106")
            ' The log is awaited until its grid has rows. For each view the first row is selected
            ' and printed, and the newest RTF window has to name the patient.
            Dim log = CType(App.AppForms.OnkocytNaplo, Naplo)
            Assert.True(Dialogs.WaitFor(Function() log.Grid.Rows.Count > 0))
            For Each view In {"Szalay lista", "Szűkített lista"}
                log.Grid.Rows(0).Selected = True
                CType(Field(log, "_view"), ComboBox).SelectedItem = view
                Find(Of Button)(log, "BtnPrint").PerformClick()
                Assert.Contains("Minta Mária", Box(Application.OpenForms.OfType(Of RTFDocument)().Last()).Text)
            Next
            Dim narrowed = Box(Application.OpenForms.OfType(Of RTFDocument)().Last()).Text
            ' The narrowed list is the last one printed. It has to translate the X marks into yes
            ' texts and list IUD as the contraception.
            For Each t In {"Utolsó menses: 2026.11.20", "Partus: 2", "Terhes: Igen", "Fogamzásgátlás: Igen: IUD"}
                Assert.Contains(t, narrowed)
            Next
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD63_FeminaGynaecology_TheLastMenstruationReachesThePregnancyCareAndGivesThePregnancysAge()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Dim root = Patient("Minta", "Mária", "1990.01.01", "2 - Nő", "111 111 110")
            ' The status recorded at an earlier visit.
            App.DBConn.RunSqlAddRecord("NgyStat", 1, "2026.01.01", root, root, "<Record ANTCP=""Pirula"" CIKLSZ=""28"" />")
            Femina()
            Dim sheet = CardFor(md, "Btn0301", "VizsgalatiLap")
            Turn(sheet.FindPanel("NGYINFO"))
            Dim info = sheet.FindPanel("NGYINFO")
            Assert.Equal({"2026.01.01", "Pirula"}, {info.GetControlValue("UTMENS"), info.GetControlValue("ANTCP")})
            Dim lmp = Today.AddDays(-40).ToString("yyyy.MM.dd")
            ' Changing the last menstruation on NGYINFO has to carry it to the pregnancy-care and
            ' cytology panels. It also becomes the RecordKey of the stored status record.
            info.GetControl("UTMENS").Text = lmp
            Assert.Equal(lmp, sheet.GetControlValue("TERHGOND", "UTMENS"))
            Assert.Equal(lmp, sheet.GetControlValue("ONKOCYT", "UTMENS"))
            Assert.Equal(lmp, App.DBConn.RunScalarQry($"SELECT RecordKey FROM Data WHERE Root={root} AND RecordType='NgyStat'"))
            ' The pregnancy's age and its expected delivery, by the menstruation and by the ultrasound, from the visit's day.
            Dim uh = sheet.FindPanel("UHVIZSG")
            ' OnValidated is raised after each value, as leaving the field would do, so the
            ' computed fields are recalculated.
            For Each v In {("UTMENS", lmp), ("UHTERH", "6 hét 0 nap")}
                uh.GetControl(v.Item1).Text = v.Item2
                GetType(Control).GetMethod("OnValidated", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(uh.GetControl(v.Item1), {EventArgs.Empty})
            Next
            ' Worked example: the menstruation 40 days ago gives 5 weeks and 5 days (35 + 5), and
            ' a due date of today + 280 − 40 = 240 days. The ultrasound age of 6 weeks 0 days is
            ' 42 days, which gives today + 280 − 42 = 238 days.
            Assert.Equal({"05 hét 5 nap", Today.AddDays(240).ToString("yyyy.MM.dd"), Today.AddDays(238).ToString("yyyy.MM.dd")}, {uh.GetControlValue("SZTERH"), uh.GetControlValue("SZSZIDEJE"), uh.GetControlValue("UHSZIDEJE")})
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD63_FeminaGynaecology_TheWeeksCareDataSavedAsTemplateIsLoadedOnTheNextSheet()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Patient("Minta", "Mária", "1990.01.01", "2 - Nő", "111 111 110")
            Femina()
            Dim sheet = CardFor(md, "Btn0301", "VizsgalatiLap")
            ' The pregnancy's last menstruation, and an IUD put in five years ago, which the next sheet's header reminds of.
            sheet.FindPanel("NGYINFO").GetControl("UTMENS").Text = Today.AddDays(-84).ToString("yyyy.MM.dd")
            sheet.FindPanel("NGYINFO").SetControlValue("ANTCP", "IUD")
            sheet.FindPanel("NGYINFO").SetControlValue("IUDDatum", Today.AddYears(-5).ToString("yyyy.MM.dd"))
            sheet.FindPanel("NGYINFO").SetComboValue("HORMP", "5")
            ' The visit type F3 shows the pregnancy-care panel, which the template button belongs
            ' to.
            sheet.FindPanel("BETEGFORGNAPLO").SetComboValue("ELL_TIP", "F3")         ' pregnancy care shows its panel
            Dim care = sheet.FindPanel("TERHGOND")
            care.SetControlValue("SZTERHH", "12 hét")
            care.SetControlValue("GONDADAT", "Kombinált teszt")
            ' The menu of the care's template button saves the care data as the week's template.
            Dialogs.Answer(DialogResult.Yes)
            ' The item of the template button's context menu is clicked directly. The Yes
            ' registered before it answers the save question.
            CType(care.GetControl("_SABL"), Button).ContextMenuStrip.Items.Cast(Of ToolStripItem)().Single(Function(i) i.Text = "Gondozási adatok mentése heti sablonként").PerformClick()
            Press(sheet, "BtnSave")
            sheet.Close()
            Choose("Minta")
            ' A sheet of today already exists, so the No answers the reopen question and a new
            ' sheet is made.
            Dialogs.Answer(DialogResult.No)           ' a sheet of today is open: a new one
            Click(md.MainMenu, "Btn0301")
            sheet = Card("VizsgalatiLap")
            ' The IUD dated five years back makes the header's _A1 reminder visible, and the
            ' hormone combo keeps the value set on the earlier sheet.
            Assert.True(sheet.FindPanel("VLapHDR").GetControl("_A1").Visible)
            Assert.Equal("5 - Kombinált", sheet.GetControlValue("NGYINFO", "HORMP"))
            sheet.FindPanel("BETEGFORGNAPLO").SetComboValue("ELL_TIP", "F3")
            care = sheet.FindPanel("TERHGOND")
            ' The same week value as when the template was saved is set before _SABL is pressed,
            ' and the saved care data is loaded back.
            care.SetControlValue("SZTERHH", "12 hét")
            Dialogs.Answer(DialogResult.Yes)
            Press(care, "_SABL")
            Assert.Equal("Kombinált teszt", care.GetControlValue("GONDADAT"))
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD64_Labels_TheImagingExamsLabelsArePrinted()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Patient("Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
            Dim ctmr = CardFor(md, "Btn0302", "CTMR")
            Press(ctmr, "BtnSave")
            Press(ctmr, "BtnPrint")
            Assert.Contains("Radiológiai lelet", Box(Application.OpenForms.OfType(Of RTFDocument)().Last()).Text)
            Assert.Contains("Minta Mária", Box(Application.OpenForms.OfType(Of RTFDocument)().Last()).Text)
            Dialogs.Answer(Sub(f)
                               ' The print quantity dialog is set to 2, so the label PDF has to
                               ' contain the patient's name twice.
                               CType(f, telroZo.Common.nedReports.PrintQty).Quantity.Value = 2
                               CType(f.AcceptButton, Button).PerformClick()
                           End Sub)
            Dim since = Date.Now
            Press(ctmr, "_ETIKETT")
            Dim label = PrintedPdf(since, "Minta Mária")
            Assert.Equal(2, Text.RegularExpressions.Regex.Matches(label, "Minta Mária").Count)
            ' The name's line ends above the line of the birth date and TAJ.
            Dim words = PrintedWords(since, "Minta Mária", "1950.01.01")
            ' PrintedWords gives the printed words with their positions. The name's last word has
            ' to end no lower than the top of the birth date.
            Assert.True(words.First(Function(w) w.Text = "Mária").Bottom <= words.First(Function(w) w.Text = "1950.01.01").Top)
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD70_F2Lists_ACodePickedAtTheLastLevelLandsInTheSheetsCellAndTheCTMRCardsBox()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Dim root As Long
            Dim sheet = NewSheet(md, root)
            Dim nf = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
            ' F2 lists the chapters, a chapter its categories, a category its codes; the code picked goes into the field.
            Dim f2 = Sub(box As Control)
                         GetType(Control).GetMethod("OnKeyDown", nf).Invoke(box, {New KeyEventArgs(Keys.F2)})
                         Dim popup = PopupControl()
                         For Each level In {"J00-J99 ", "J45 ", "J4590 "}
                             popup.Controls.OfType(Of ListView).Single().Items.Cast(Of ListViewItem).First(Function(i) i.Text.StartsWith(level)).Selected = True
                             Run(popup, "Pick")
                         Next
                     End Sub
            Dim diag = sheet.FindPanel("DIAGNOZIS").FindListView("DIAGNOZIS")
            Dim row = diag.AddEmptyRow()
            GetType(nedListView).GetMethod("BeginEdit", nf).Invoke(diag, {row, diag.ColumnIndexOf("BNO")})
            f2(diag.EditBox)
            ' Enter keeps the picked code in the cell. The CT/MR card's plain field takes the same
            ' pick without it.
            GetType(Control).GetMethod("OnKeyDown", nf).Invoke(diag.EditBox, {New KeyEventArgs(Keys.Enter)})
            Assert.Equal({"J4590", "Asthme, sans précision"}, {row.SubItems(diag.ColumnIndexOf("BNO")).Text, row.SubItems(diag.ColumnIndexOf("BNO_NEV")).Text})
            Dim fin = CardFor(md, "Btn0302", "CTMR").FindPanel("OEPFINA")
            f2(fin.GetControl("BNO"))
            Assert.Equal({"J4590", "Asthme, sans précision"}, {fin.GetControlValue("BNO"), fin.GetControlValue("BNO_NEV")})
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

End Class
