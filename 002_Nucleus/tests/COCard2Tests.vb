' Checks the CO cards' document, referral, prescription, EESZT, vaccination, master-data,
' data-entry and e-mail jobs end to end. Each test resets Dialogs, starts CO through BeginCO,
' builds its employer, employee and list rows through COData or direct SQL, then presses named
' controls on the cards. Modal windows are answered by Dialogs.Answer calls queued before the
' press that opens them, in the order the windows appear. Results are checked in both the windows
' and the database, and EESZT traffic is checked through the server's recorded Submissions, polled
' with Dialogs.WaitFor. Protected or private handlers such as OnKeyDown, OnValidated, BeginEdit
' and EndEdit are invoked by reflection to stand in for keys, leaving and editing.
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Nucleus.Common.DataModel.Kartonok
Imports telroZo.Nucleus.EESZT

''' <summary>
''' The CO cards' further jobs behind the licence gate (CO jobs 32–37, 39, 40, 42): documents,
''' referrals, prescriptions and EESZT from the cards, vaccinations, master data, data-entry aids
''' and results by e-mail, driven from the cards' buttons.
''' </summary>
Public Class COCard2Tests

    ''' <summary>
    ''' A scanned file and an earlier certificate are listed together; the certificate opens with
    ''' its RTF escapes decoded; deleting the scan removes its archive file; and a template document
    ''' is stored with the employee.
    ''' </summary>
    <Fact>
    Public Sub CO40_CardDocuments_AScannedDocumentIsListedWithTheStoredOnesWhichOpenAndIsDeleted()
        Dialogs.Reset()
        Dim co = BeginCO()
        Dim root = COData.Employee(COData.Employer(co, "Gyár Kft."), "Kiss", "Éva", "1980.02.02", "222 222 220")
        Dim scan = Path.Combine(App.AppDataFolder, "lelet.pdf")
        ' The content only has to survive the archiving unchanged, because it is compared byte for
        ' byte later.
        File.WriteAllText(scan, "%PDF-1.4 lelet")
        ' A certificate stored earlier, as the documents' saving stores one.
        Dim rep = App.DBConn.RunSqlAddRecord("Report", 1, "Igazolás", root, 0, "<Record text=""{\rtf1 Igazolom, hogy Kiss \u201?va megjelent, ő és ű.}"" />")
        ' @T fills both Created and LastUpdated with a time one day back, and ReportRecordID links
        ' the row to the Report record added above.
        App.DBConn.DBClient.RunParametricSql("INSERT INTO Dokumentumok (Root, Parent, ReportRecordID, FormDataRecID, ReportName, ReportVersion, DocType, Description, Status, Created, LastUpdated) VALUES (@R, 0, @Rep, 0, 'rtf_Igazolás', 1, 'Egyéb dokumentum', 'Igazolás', 0, @T, @T)",
                                             "@R", root, "@Rep", rep, "@T", Date.Now.AddDays(-1))
        Dim master = COData.OpenFor(co, "Btn02", "Kiss", "Törzskarton")
        ' The three answers follow the windows the scan press opens: the file picker, the OPT1
        ' choice, then the description typed into Value and confirmed with OK.
        Dialogs.Answer(Sub(d) PickFile(d, scan))
        Dialogs.Answer(Sub(d) Press(d, "OPT1"))
        Dialogs.Answer(Sub(d)
                           d.Controls.Find("Value", True).Single().Text = "Vérkép"
                           Press(d, "OK")
                       End Sub)
        Press(master, "_DOKSCAN")
        Dim table = CType(master.Controls.Find("_DOKUMENTUMOK", True).Single(), nedTableView)
        ' The scan is listed first, with type Beutaló from OPT1 and the description typed as
        ' Vérkép.
        Assert.Equal({"Beutaló|Vérkép", "Egyéb dokumentum|Igazolás"}, table.Rows.Cast(Of DokumentumRec).Select(Function(r) $"{r.Tipus.Value}|{r.Leiras.Value}").ToArray())
        ' ArchiveFile holds a path with backslashes. It is converted to the platform separator
        ' before being joined to ArchiveFolder, and only the scan's row has one.
        Dim stored = Path.Combine(App.ArchiveFolder, CStr(App.DBConn.RunScalarQry($"SELECT ArchiveFile FROM Dokumentumok WHERE Root={root} AND ArchiveFile IS NOT NULL")).Replace("\"c, Path.DirectorySeparatorChar))
        Assert.Equal("%PDF-1.4 lelet", File.ReadAllText(stored))

        ' Row 1 is the certificate, which opens in an RTFDocument window.
        table.TableControl.Items(1).Selected = True
        Press(master, "_DOKOPEN")
        Dim opened = Application.OpenForms.OfType(Of RTFDocument).Last()
        Assert.Contains("Igazolom, hogy Kiss Éva megjelent, ő és ű.", Box(opened).Text, StringComparison.Ordinal)
        CType(Field(opened, "_save"), ToolStripButton).PerformClick()       ' saved again: still one document, with its PDF for EESZT
        opened.Close()
        ' Row 0 is the scan; after its deletion only the certificate remains.
        table.TableControl.Items(0).Selected = True
        Press(master, "_DOKDEL")
        Assert.Single(table.Rows)
        ' Új irat on the card: a fitness opinion of the employee, stored with the employee's documents.
        PickTemplate("Gépjárművezetői alkalmassági vélemény")
        Press(master, "_UJIRAT")
        Dim opinion = Application.OpenForms.OfType(Of telroZo.Common.nedReports.nedReportForm)().Last()
        Assert.Contains("Név: Kiss Éva", opinion.GetReportElement("TEXT1").Text)
        SaveDocument(opinion)
        opinion.Close()
        master.Close()
        ' Saving again keeps the certificate linked to the same report record instead of creating
        ' a new one.
        Assert.Equal(rep, CLng(App.DBConn.RunScalarQry($"SELECT ReportRecordID FROM Dokumentumok WHERE Root={root} AND ReportName='rtf_Igazolás'")))
        Assert.Equal(1L, CLng(App.DBConn.RunScalarQry($"SELECT COUNT(*) FROM Dokumentumok WHERE Root={root} AND ReportName='JogsiAlkVel'")))
        ' Deleting the scan also deleted the archived copy on disk.
        Assert.False(File.Exists(stored))
    End Sub

    ''' <summary>
    ''' A referral and two opinions are written from the exam sheet and then listed on the master
    ''' card with their types and descriptions.
    ''' </summary>
    <Fact>
    Public Sub CO32_DocumentsAndReferrals_AReferralAndACertificateAreWrittenOnTheSheet()
        Dialogs.Reset()
        Dim co = BeginCO()
        ' One Kardiológia entry is put into the referral template list so that the Sablonok menu
        ' can offer it.
        App.DBConn.RunSqlCmd("INSERT INTO Lists (Name, ListType, Code, Value) VALUES ('RTFSablonokB', 'Code', 'Kardiológia', 'Kérem kardiológiai kivizsgálását.')")
        Dim sheet = NewSheet(co)
        PickTemplate("Beutaló")
        Press(sheet, "_BEUTALO")
        Dim beu = Application.OpenForms.OfType(Of RTFDocument).Last()
        Box(beu).Select(Box(beu).TextLength, 0)                        ' at the end of the body, where the user clicked
        PickMenu(beu, "Sablonok", "Kardiológia")                       ' the template picked before the fields are filled
        beu.GetReportPanel().SetControlValue("TOV_OK", "Szakorvosi vizsgálat")
        ' The code is resolved through the INTEZMENYEK row that NewSheet inserted, which gives the
        ' institution and department in the text below.
        Verify(beu.GetReportPanel(), "KGY_KOD", "123456789")
        Dim text = Box(beu).Text
        Assert.Contains("Kiss Éva", text)
        Assert.Contains("Gyár Kft.", text)
        ' The two spaces before the department name are part of the expected text.
        Assert.Contains("Beutalva: 123456789 - Városi Kórház,  Kardiológia", text)
        CType(Field(beu, "_save"), ToolStripButton).PerformClick()

        PickTemplate("Igazolás")
        Press(sheet, "_UJIRAT")
        Dim iga = Application.OpenForms.OfType(Of RTFDocument).Last()
        Assert.Contains("Igazolom, hogy Kiss Éva", Box(iga).Text)
        CType(Field(iga, "_save"), ToolStripButton).PerformClick()
        PickTemplate("Lőfegyvertartási alkalmassági vélemény")
        Press(sheet, "_UJIRAT")
        Dim vel = Application.OpenForms.OfType(Of telroZo.Common.nedReports.nedReportForm).Last()
        SaveDocument(vel)
        beu.Close() : iga.Close() : vel.Close() : sheet.Close()
        ' The master card lists them with their types and descriptions.
        Dim master = COData.OpenFor(co, "Btn02", "Kiss", "Törzskarton")
        Dim table = CType(master.Controls.Find("_DOKUMENTUMOK", True).Single(), nedTableView)
        ' The three documents appear in the reverse of the order in which they were saved.
        Assert.Equal({"Egyéb dokumentum|Lőfegyvertartási alkalmassági vélemény", "Egyéb dokumentum|Igazolás", "Beutaló|Kardiológia"}, table.Rows.Cast(Of DokumentumRec).Select(Function(r) $"{r.Tipus.Value}|{r.Leiras.Value}").ToArray())
        ' The stored referral keeps the template's text beside its fields.
        table.TableControl.Items(2).Selected = True
        Press(master, "_DOKOPEN")
        text = Box(Application.OpenForms.OfType(Of RTFDocument).Last()).Text
        Assert.Contains(")" & vbLf & "Kérem kardiológiai kivizsgálását.", text, StringComparison.Ordinal)   ' on its own line, as the window showed it
        Assert.Contains("Beutalva: 123456789 - Városi Kórház,  Kardiológia", text)
    End Sub

    ''' <summary>
    ''' Two referrals from one sheet are sent to EESZT, listed on the sheet at once, listed again
    ''' when the visit is reopened, printed, and one is deleted.
    ''' </summary>
    <Fact>
    Public Sub CO33_ReferralManagement_TheSheetsReferralsAreSentAsEBeutaloListedReopenedAndDeleted()
        Dialogs.Reset()
        Dim co = BeginCO()
        ' The server built for the employee records every submission and is disposed when the
        ' Using block ends.
        Using server = StandIn(COData.KissEva)
            Dim sheet = NewSheet(co)
            ' The second institution makes the two referrals distinguishable in the list.
            App.DBConn.RunSqlCmd("INSERT INTO INTEZMENYEK (KGY_KOD, KGY_NEV, INTEZMENY) VALUES ('987654321', 'Bőrgyógyászat', 'Szűcs Kórház')")
            ' Signing in comes before the referrals are saved, so their saves can be sent.
            SignIn(co.MainMenu)
            For Each kod In {"123456789", "987654321"}
                PickTemplate("Beutaló")
                Press(sheet, "_BEUTALO")
                Dim beu = Application.OpenForms.OfType(Of RTFDocument).Last()
                beu.GetReportPanel().SetControlValue("TOV_OK", "Szakorvosi vizsgálat")
                Verify(beu.GetReportPanel(), "KGY_KOD", kod)
                ' The second reason is typed and saved straight away with the toolbar's Mentés (the input not left).
                If kod = "123456789" Then Verify(beu.GetReportPanel(), "BEUT_OK", "Mellkasi fájdalom") Else beu.GetReportPanel().GetControl("BEUT_OK").Text = "Mellkasi fájdalom, kérem kivizsgálását"
                CType(Field(beu, "_save"), ToolStripButton).PerformClick()
                beu.Close()
            Next
            ' Waits until exactly two BS submissions have been recorded, one for each saved
            ' referral.
            Assert.True(Dialogs.WaitFor(Function() server.Submissions.Where(Function(x) x.@Type = "BS").Count() = 2))
            Dim list = CType(sheet.Controls.Find("_TOVABBKULDESEK", True).Single(), ListView)        ' listed on the open sheet at once
            ' Column 5 shows each referral as code, institution and department.
            Assert.Equal({"123456789 - Városi Kórház,  Kardiológia", "987654321 - Szűcs Kórház,  Bőrgyógyászat"}, list.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(5).Text).ToArray())
            Dim id = sheet.RecID
            sheet.Close()

            Dim master = COData.OpenFor(co, "Btn02", "Kiss", "Törzskarton")
            Dim visits = CType(master.Controls.Find("_MEGJELENESEK", True).Single(), nedTableView)
            ' The visit whose RecordView ID equals the closed sheet's RecID is double-clicked,
            ' which reopens that sheet.
            DoubleClick(visits.TableControl, visits.TableControl.Items.Cast(Of ListViewItem).Single(Function(i) CType(i.Tag, telroZo.Common.Models.RecordView).ID = id))
            sheet = OpenCard("Kiss Éva")
            list = CType(sheet.Controls.Find("_TOVABBKULDESEK", True).Single(), ListView)
            Assert.Equal({"123456789 - Városi Kórház,  Kardiológia", "987654321 - Szűcs Kórház,  Bőrgyógyászat"}, list.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(5).Text).ToArray())
            DoubleClick(list, list.Items(1))
            Dim opened = Application.OpenForms.OfType(Of RTFDocument).Last()
            Assert.Contains("Beutalva: 987654321 - Szűcs Kórház,  Bőrgyógyászat", Box(opened).Text, StringComparison.Ordinal)
            Assert.Contains("A beutalás oka, kérdés: Mellkasi fájdalom, kérem kivizsgálását", Box(opened).Text, StringComparison.Ordinal)
            ' PrintOut's result is used as the start time for finding the new PDF, which must
            ' contain the typed reason.
            PrintedPdf(PrintOut(opened), "A beutalás oka, kérdés: Mellkasi fájdalom, kérem kivizsgálását")
            opened.Close()
            ' Delete on a referral's row deletes it, once the user agrees.
            Assert.Equal(1, CInt(App.DBConn.RunScalarQry($"SELECT COUNT(*) FROM Dokumentumok WHERE ID={list.Items(0).Text}")))
            ' The row's first column is the document ID, which is kept to check the deletion in
            ' the database.
            Dim deleted = list.Items(0).Text
            list.SelectedItems.Clear()
            list.Items(0).Selected = True
            Dialogs.Answer(DialogResult.Yes)
            ' OnKeyDown is protected, so it is invoked by reflection with Delete. The Yes answer
            ' was queued first for the confirmation.
            GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(list, {New KeyEventArgs(Keys.Delete)})
            Assert.Equal({"987654321 - Szűcs Kórház,  Bőrgyógyászat"}, list.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(5).Text).ToArray())
            Assert.Equal(0, CInt(App.DBConn.RunScalarQry($"SELECT COUNT(*) FROM Dokumentumok WHERE ID={deleted}")))
            sheet.Close() : master.Close()
        End Using
    End Sub

    ''' <summary>
    ''' A drug written on the sheet is stored as a prescription, listed, printed on the sheet,
    ''' refused for copying while unprinted, and sent to EESZT.
    ''' </summary>
    <Fact>
    Public Sub CO34_Prescribing_ADrugWrittenOnTheSheetIsSentAsERecept()
        Dialogs.Reset()
        Dim co = BeginCO()
        Using server = StandIn(COData.KissEva)
            ' The GYOGYSZ row lets the TTT lookup find the drug name.
            App.DBConn.RunSqlCmd("INSERT INTO GYOGYSZ (OEP_TTT, OEP_NEV) VALUES ('100000001', 'ALGOPYRIN 500 MG TABLETTA')")
            Dim sheet = NewSheet(co)
            SignIn(co.MainMenu)
            Dialogs.Answer(Sub(f)
                               Dim ttt = f.Controls.Find("TTT", True).Single()
                               ttt.Text = "100000001"
                               ' Raising OnLeave on the TTT input runs its lookup, as leaving the
                               ' box would, before the quantity and dose are filled.
                               GetType(Control).GetMethod("OnLeave", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(ttt, {EventArgs.Empty})
                               f.Controls.Find("MENNYISEG", True).Single().Text = "1"
                               f.Controls.Find("DOZIS", True).Single().Text = "2x1"
                               f.Controls.OfType(Of Button).Single(Function(b) b.Text = "Mentés").PerformClick()
                           End Sub)
            Press(sheet, "_UJAKUTGY")
            ' The prescription is found through its Parent, the sheet's RecID, and its Data row
            ' holds the drug in its XML.
            Dim rx = App.DBConn.RunSqlToRow($"SELECT R.Type, D.XML FROM Receptek R INNER JOIN Data D ON D.ID=R.RecordID WHERE R.Parent={sheet.RecID}")
            Assert.Equal("T", rx(0))
            Assert.Contains("ALGOPYRIN 500 MG TABLETTA", CStr(rx(1)))
            Dim akut = CType(sheet.Controls.Find("_AKT_GYOGYSZ", True).Single(), nedTableView).TableControl
            ' Skip(2).Take(3) reads the name, quantity and dose columns of the single row.
            Assert.Equal({"ALGOPYRIN 500 MG TABLETTA", "1", "2x1"}, akut.Items.Cast(Of ListViewItem).Single().SubItems.Cast(Of ListViewItem.ListViewSubItem).Skip(2).Take(3).Select(Function(c) c.Text).ToArray())
            Press(sheet, "BtnPrint")                                    ' the sheet's therapy lists the prescription
            COData.Printed("Vizsgálati Lap", "Szöveg", "ALGOPYRIN 500 MG TABLETTA (1): 2x1")
            ' A permanent drug not printed yet is not copied: it can still be changed.
            Dialogs.Answer(Sub(f)
                               Dim ttt = f.Controls.Find("TTT", True).Single()
                               ttt.Text = "100000001"
                               GetType(Control).GetMethod("OnLeave", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(ttt, {EventArgs.Empty})
                               f.Controls.Find("MENNYISEG", True).Single().Text = "1"
                               f.Controls.Find("DOZIS", True).Single().Text = "1x1"
                               f.Controls.OfType(Of Button).Single(Function(b) b.Text = "Mentés").PerformClick()
                           End Sub)
            ' The second drug goes to the permanent list, whose first row is selected for copying.
            Press(sheet, "_UJALLGY")
            Dim all = CType(sheet.Controls.Find("_ALL_GYOGYSZEREK", True).Single(), nedTableView).TableControl
            all.Items(0).Selected = True
            Press(sheet, "_COPYRCP")
            ' The copy is refused with this message because the prescription has not been printed
            ' yet.
            Assert.Contains(Dialogs.Messages, Function(m) m.Contains("A recept még nem volt nyomtatva"))

            Press(sheet, "_EESZTRCP")
            ' The send succeeds once an RS submission mentioning the drug is recorded.
            Assert.True(Dialogs.WaitFor(Function() server.Submissions.Any(Function(x) x.@Type = "RS" AndAlso x.ToString().Contains("ALGOPYRIN"))))
            sheet.Close()
        End Using
    End Sub

    ''' <summary>
    ''' A saved visit is sent to the eKatalógus, and the master card's table tools query the
    ''' catalogue and the EHR documents.
    ''' </summary>
    <Fact>
    Public Sub CO35_EESZTFromTheCard_TheVisitGoesToTheEKatalogusAndTheCardQueriesItAndTheEHR()
        Dialogs.Reset()
        Dim co = BeginCO()
        ' The server starts with one catalogue entry and two EHR documents for the employee's TAJ.
        Using server = StandIn(COData.KissEva, "KATALOGUS;222 222 220;Ellatas=Háziorvosi vizsgálat", "EHR;222 222 220;Cim=Zárójelentés", "EHR;222 222 220;Cim=Laborlelet")
            SignIn(co.MainMenu)
            ' Creating and saving a sheet is enough to send its visit; the test waits for the KS
            ' submission.
            NewSheet(co).Close()
            Assert.True(Dialogs.WaitFor(Function() server.Submissions.Any(Function(x) x.@Type = "KS")))

            Dim master = COData.OpenFor(co, "Btn02", "Kiss", "Törzskarton")
            TableTool(Find(Of Control)(master, "_MEGJELENESEK"), "eKatalógus lekérdezése")
            Dim ehr = CType(App.AppForms.EHRDldr, Form)
            ' The EHR window's query panels are read in order: page 0 is the catalogue query and
            ' page 1 the documents.
            Dim pages = All(ehr).OfType(Of QueryPanel).ToList()
            Assert.Equal(2, pages(0).List.Items.Count)
            TableTool(Find(Of Control)(master, "_DOKUMENTUMOK"), "eHr dokumentumok")
            ' The titles are sorted before comparison, so the server's order does not matter.
            Assert.Equal({"Laborlelet", "Zárójelentés"}, pages(1).List.Items.Cast(Of ListViewItem).Select(Function(i) CType(i.Tag, XElement).@Cim).OrderBy(Function(c) c).ToArray())
            ehr.Close() : master.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Two vaccinations are entered from the master card, the older one is deleted, and the stored
    ''' record keeps only the other.
    ''' </summary>
    <Fact>
    Public Sub CO36_Vaccinations_AreEnteredListedAndDeletedOnTheMasterCard()
        Dialogs.Reset()
        Dim co = BeginCO()
        Dim root = COData.Employee(COData.Employer(co, "Gyár Kft."), "Kiss", "Éva", "1980.02.02", "222 222 220")
        Dim master = COData.OpenFor(co, "Btn02", "Kiss", "Törzskarton")
        ' Each answer is queued just before its own press, because each press opens one input
        ' dialog.
        For Each v In {("2024.03.01", "Tetanusz"), ("2024.10.15", "Influenza")}
            Dialogs.Answer(Sub(d)
                               Dim p = CType(d, PanelDialog).GetDialogPanel()
                               p.SetControlValue("DATUM", v.Item1)
                               p.SetControlValue("Oltóanyag", v.Item2)
                               p.SetControlValue("OLT_A_SZ", "A123")
                               CType(d.AcceptButton, Button).PerformClick()
                           End Sub)
            Press(master, "_UJOLT")
        Next
        Dim list = CType(master.Controls.Find("_OLTASOK", True).Single(), ListView)
        ' The vaccination entered last, with the later date, is listed first; column 2 holds the
        ' vaccine.
        Assert.Equal({"Influenza", "Tetanusz"}, list.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(2).Text).ToArray())

        ' Row 1 is the Tetanusz entry, the one deleted after the Yes answer.
        list.Items(1).Selected = True
        Dialogs.Answer(DialogResult.Yes)
        Press(master, "_TORLOLT")
        master.Close()
        Assert.Equal({"Influenza"}, list.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(2).Text).ToArray())
        ' The stored Oltasok record is read back to confirm the deletion reached the database.
        Dim xml = App.DBConn.GetDataXML($"Root={root} AND RecordType='Oltasok'")
        Assert.Contains("Influenza", xml)
        Assert.DoesNotContain("Tetanusz", xml)
    End Sub

    ''' <summary>
    ''' A workplace, a job and a site are entered on the employer's card, saved, listed and
    ''' reloaded, and each is stored under the employer.
    ''' </summary>
    <Fact>
    Public Sub CO37_EmployerMasterData_ASiteAWorkplaceAndAJobAreSavedAndListedOnTheEmployersCard()
        Dialogs.Reset()
        Dim co = BeginCO()
        Dim employer = COData.Employer(co, "Gyár Kft.")
        ' The answer picks the first employer in the chooser window that Btn05 opens.
        Dialogs.Answer(Sub(f)
                           f.Controls.Find("MunkaltatokList", True).OfType(Of ListView).Single().Items(0).Selected = True
                           Press(f, "B_OK")
                       End Sub)
        Click(co.MainMenu, "Btn05")
        Dim card = OpenCard("Munkáltató")
        Press(card, "_UJMH")
        card.SetControlValue("MUNKAHELY_INFO", "NEV", "Szerelőcsarnok")
        Press(card, "_UJMK")
        card.SetControlValue("MUNKAKOR_INFO", "MKOR_NEV", "Hegesztő")
        ' A site: its typed post code brings its town.
        Dim sites = CType(card.FindPanel("TELEPHELYEK").GetControl("Telephelyek"), nedListView)
        Dim nf = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        For Each c In {(0, "Szegedi telep"), (1, "6720")}
            ' BeginEdit and EndEdit are private, so they are invoked by reflection. Row 0 gets the
            ' name in column 0, then the post code in column 1, and EndEdit(True) keeps each
            ' value.
            GetType(nedListView).GetMethod("BeginEdit", nf).Invoke(sites, {sites.Items(0), c.Item1})
            sites.EditBox.Text = c.Item2
            GetType(nedListView).GetMethod("EndEdit", nf).Invoke(sites, {True})
        Next
        ' The town in column 2 is filled from post code 6720 when the edit ends.
        Assert.Equal("Szeged", sites.Items(0).SubItems(2).Text)
        Press(card, "BtnSave")
        Dim workplaces = CType(card.Controls.Find("_MUNKAHELYEK", True).Single(), ListView)
        Assert.Equal({"Szerelőcsarnok"}, workplaces.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text).ToArray())
        Assert.Equal({"Hegesztő"}, CType(card.Controls.Find("_MUNKAKOROK", True).Single(), ListView).Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text).ToArray())
        Press(card, "_UJMH")
        ' After a new workplace is started, double-clicking the saved row loads it back into the
        ' MUNKAHELY_INFO panel.
        DoubleClick(workplaces, workplaces.Items(0))
        Assert.Equal("Szerelőcsarnok", card.GetControlValue("MUNKAHELY_INFO", "NEV"))
        card.Close()
        ' Exactly one Uzemegyseg row is expected, and its Root is the employer.
        Assert.Equal(employer, CLng(App.DBConn.RunScalarQry("SELECT Root FROM Data WHERE RecordType='Uzemegyseg'")))
        Assert.Equal("Hegesztő", App.DBConn.RunScalarQry($"SELECT RecordKey FROM Data WHERE RecordType='Munkakor' AND Root={employer}"))
        Assert.Contains("TELEPH=""Szegedi telep""", App.DBConn.GetDataXML($"Root={employer} AND RecordType='Diviziok'"))
    End Sub

    ''' <summary>
    ''' Signing an employee out with a date closes the card on that day and marks the employee as
    ''' signed out.
    ''' </summary>
    <Fact>
    Public Sub CO37_EmployeeMasterData_ASignedOutEmployeesCardIsClosedOnTheDay()
        Dialogs.Reset()
        Dim co = BeginCO()
        Dim root = COData.Employee(COData.Employer(co, "Gyár Kft."), "Kiss", "Éva", "1980.02.02", "222 222 220")
        Dim master = COData.OpenFor(co, "Btn02", "Kiss", "Törzskarton")
        ' The card must be in edit mode before _KIJEL and the sign-out fields take effect.
        Press(master, "BtnEdit")
        Press(master, "_KIJEL")
        master.SetControlValue("REGISZTER", "KIJELENT_IDO", "2024.06.30")
        master.SetControlValue("REGISZTER", "KIJELENT_JC", "Munkaviszonya megszűnt")
        Press(master, "BtnSave")
        master.Close()
        Assert.Contains("STATUSZ=""Kijelentett dolgozó""", App.DBConn.GetDataXML($"ID={root}"))
        Dim k = App.DBConn.RunSqlToRow($"SELECT DateClose, Status FROM Kartonok WHERE Root={root}")
        ' DateClose is stored as yyyyMMdd, so 2024.06.30 becomes "20240630".
        Assert.Equal("20240630", k(0))
        ' Both bits of 10 must be set: status 10 or 11 gives 10, while status 8 gives 8 and fails.
        Assert.Equal(10, CInt(k(1)) And 10)
    End Sub

    ''' <summary>
    ''' F4 on the TAJ input changes the number. A free number is simply stored, while a number held
    ''' by another card needs confirmation and links the two cards.
    ''' </summary>
    <Fact>
    Public Sub CO37_TAJChange_F4GivesTheCardANewNumberAndATakenOneLinksTheCards()
        Dialogs.Reset()
        Dim co = BeginCO()
        Dim employer = COData.Employer(co, "Gyár Kft.")
        Dim root = COData.Employee(employer, "Kiss", "Éva", "1980.02.02", "222 222 220")
        Dim other = COData.Employee(employer, "Nagy", "Anna", "1975.05.05", "444 444 440")
        Dim master = COData.OpenFor(co, "Btn02", "Kiss", "Törzskarton")
        Dim taj = master.FindPanel("SZEMADAT").GetControl("TAJSZAM")
        ' OnKeyDown is protected and is fetched once so F4 can be raised on the input on each
        ' pass.
        Dim f4 = GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        For Each t In {"333 333 330", "444 444 440"}
            Dialogs.Answer(Sub(d)
                               CType(d, PanelDialog).GetDialogPanel().SetControlValue("TAJSZAM", t)
                               CType(d.AcceptButton, Button).PerformClick()
                           End Sub)
            ' Only the taken number asks for confirmation, so the Yes answer is queued for it
            ' alone.
            If t = "444 444 440" Then Dialogs.Answer(DialogResult.Yes)
            f4.Invoke(taj, {New KeyEventArgs(Keys.F4)})
            ' After each change the TAJ table holds exactly one number for the card, the new one.
            Assert.Equal({t}, App.DBConn.RunSqlToList($"SELECT TAJ FROM TAJ WHERE Root={root}"))
            Assert.Contains($"TAJSZAM=""{t}""", App.DBConn.GetDataXML($"Root={root} AND RecordType='SzemAdatok'"))
        Next
        Assert.Contains("kartonokat összekapcsolja", Dialogs.Messages.Last())
        ' SzemKarton links this card (KID) to a TAJ row (SZID) whose Root is the other employee.
        Assert.Equal(other, CLng(App.DBConn.RunScalarQry($"SELECT T.Root FROM SzemKarton S INNER JOIN TAJ T ON T.ID=S.SZID WHERE S.KID={root}")))
        master.Close()
    End Sub

    ''' <summary>
    ''' Several data-entry aids are checked on the sheet and the master card: the macro list, the
    ''' fixed weight format, the audiogram, the aid details and F1 on the job input.
    ''' </summary>
    <Fact>
    Public Sub CO39_DataEntryAids_F1ListsTheEmployersJobsAMacroFillsTheComplaintsAndTheHearingAndAidsShow()
        Dialogs.Reset()
        Dim co = BeginCO()
        ' Hátfájás is inserted before Fejfájás, yet Fejfájás is expected first in the list.
        App.DBConn.RunSqlAddRecord("Makro", 2, "Hátfájás", 0, 0, "<Record MAKRO=""Deréktáji fájdalom, előrehajláskor erősödik."" />")
        App.DBConn.RunSqlAddRecord("Makro", 3, "Fejfájás", 0, 0, "<Record MAKRO=""Halántéktáji fejfájás."" />")
        Dim sheet = NewSheet(co)
        ' NewSheet has already created the employer, so its RecordID can be read back for the job
        ' rows.
        Dim employer = CLng(App.DBConn.RunScalarQry("SELECT RecordID FROM Kartonok WHERE Type='Munkáltató'"))
        For Each m In {"Hegesztő", "Esztergályos"}
            App.DBConn.RunSqlAddRecord("Munkakor", 1, m, employer, employer, $"<Record MKOR_NEV=""{m}"" />")
        Next
        Press(sheet, "_MAKRO")
        Dim popup = OpenPopup()
        Dim list = popup.Controls.OfType(Of ListView).Single()
        Assert.Equal({"Fejfájás", "Hátfájás"}, list.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray())
        list.Items(1).Selected = True
        ' Pick is run on the popup by name, with row 1 (Hátfájás) selected.
        Run(popup, "Pick")
        Assert.Equal("Deréktáji fájdalom, előrehajláskor erősödik.", sheet.FindPanel("PANASZOK").GetControl("PANASZOK").Text.Trim())
        ' The weight keeps its fixed form as it is left: a gap after the first digits goes to the front.
        Verify(sheet.FindPanel("VIZSGALATOK"), "TESTSULY", "72")
        ' The weight 72 must be stored with a leading space.
        Assert.StartsWith(" 72", sheet.FindPanel("VIZSGALATOK").GetControlValue("TESTSULY"))
        ' The audiogram draws the threshold typed into its list; a double click on a medical aid shows its data.
        Dim nf = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim aud = CType(sheet.FindPanel("AUDIOMETR").GetControl("AUDADAT"), nedListView)
        ' Editing row 4, column 2 of the audiogram list sets the third value of the graph point at
        ' 2000.
        GetType(nedListView).GetMethod("BeginEdit", nf).Invoke(aud, {aud.Items(4), 2})
        aud.EditBox.Text = "35"
        GetType(nedListView).GetMethod("EndEdit", nf).Invoke(aud, {True})
        Assert.Equal(35.0, CType(Field(sheet.FindPanel("AUDIOMETR").GetControl("_AUDGRAF"), "_points"), List(Of Tuple(Of Double, Double?, Double?))).Single(Function(t) t.Item1 = 2000).Item3.Value)
        App.DBConn.RunSqlCmd("INSERT INTO GYOGYSZ (OEP_TTT, OEP_NEV) VALUES ('100000001', 'JÁRÓKERET ALUMÍNIUM')")
        Dim gyse = CType(sheet.FindPanel("GYSE").GetControl("GYSELIST"), nedTableView).TableControl
        Turn(gyse)
        ' The row is inserted at the top and selected, with the TTT code matching the GYOGYSZ row
        ' in column 1.
        gyse.Items.Insert(0, New ListViewItem({"Járókeret", "100000001", "1"})).Selected = True
        ' The double click is raised directly at point (2, 2); it should show the aid's data from
        ' the drug list in a popup.
        GetType(Control).GetMethod("OnMouseDoubleClick", nf).Invoke(gyse, {New MouseEventArgs(MouseButtons.Left, 2, 2, 2, 0)})
        Assert.Contains("JÁRÓKERET ALUMÍNIUM", PopupControl().Controls(0).Text)
        PopupHost().Close()
        sheet.Close()

        Dim master = COData.OpenFor(co, "Btn02", "Kiss", "Törzskarton")
        Dim beosztas = master.FindPanel("BEOSZTAS").GetControl("BEOSZTAS")
        ' F1 on BEOSZTAS lists the employer's jobs with Esztergályos first, although it was
        ' inserted second.
        GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(beosztas, {New KeyEventArgs(Keys.F1)})
        popup = OpenPopup()
        Assert.Equal({"Esztergályos", "Hegesztő"}, popup.Controls.OfType(Of ListView).Single().Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray())
        popup.Close()
        master.Close()
    End Sub

    ''' <summary>
    ''' A saved referral template picked from the referral button's menu is filled for the employee,
    ''' saved, reopened from the sheet's list and printed.
    ''' </summary>
    <Fact>
    Public Sub CO33_TemplateReferral_ASavedTemplatePickedOnTheSheetIsSavedReopenedAndPrinted()
        Dialogs.Reset()
        Dim co = BeginCO()
        App.DBConn.RunSqlCmd("INSERT INTO Lists (Name, ListType, Code, Value) VALUES ('RTFSablonokB', 'Code', 'Kardiológia', '{\rtf1\ansi K\u233?rem kardiol\u243?giai kivizsg\u225?l\u225?s\u225?t. <#BETEG_NEVE>\par}')")
        Dim sheet = NewSheet(co)
        Dim menu = sheet.Controls.Find("_BEUTBTN", True).Single().ContextMenuStrip     ' the referral button's right-click menu
        ' Picking the template opens a report form rather than an RTFDocument.
        menu.Items.Cast(Of ToolStripItem).Single(Function(i) i.Text = "Kardiológia").PerformClick()
        Dim beu = Application.OpenForms.OfType(Of telroZo.Common.nedReports.nedReportForm).Last()
        Assert.Contains("Név: Kiss Éva", beu.GetReportElement("Munkavallalo").Text)
        Assert.Contains("Kérem kardiológiai kivizsgálását. Kiss Éva", beu.GetReportElement("Szöveg").Text, StringComparison.Ordinal)
        beu.GetReportPanel().SetControlValue("TOV_OK", "Szakorvosi vizsgálat")
        Verify(beu.GetReportPanel(), "KGY_KOD", "123456789")
        SaveDocument(beu)
        beu.Close()
        Dim list = CType(sheet.Controls.Find("_TOVABBKULDESEK", True).Single(), ListView)
        DoubleClick(list, list.Items.Cast(Of ListViewItem).Single())                ' reopened under the institution's name
        ' The print is found by its Kardiológia title and must hold the name, the institution code
        ' and the template text.
        Dim printed = COData.Printed("Kardiológia", "Szöveg", "Név: Kiss Éva", "123456789", "Kérem kardiológiai kivizsgálását.")
        Assert.Contains("Kérem kardiológiai kivizsgálását.", printed, StringComparison.Ordinal)
        sheet.Close()
    End Sub

    ''' <summary>
    ''' Unknown BNO and institution codes are refused and cleared, a known BNO code fills its name
    ''' and the diagnosis, and a template fills in the patient's name.
    ''' </summary>
    <Fact>
    Public Sub CO39_CodeChecksAndTemplates_WrongCodesAreRefusedARightBNONamesTheDiagnosisAndATemplateIsFilled()
        Dialogs.Reset()
        Dim co = BeginCO()
        App.DBConn.RunSqlCmd("INSERT INTO Lists (Name, ListType, Code, Value) VALUES ('RTFSablonokB', 'Code', 'Kardiológia', 'Kérem <#BETEG_NEVE> kardiológiai kivizsgálását.')")
        Dim sheet = NewSheet(co)
        PickTemplate("Beutaló")
        Press(sheet, "_BEUTALO")
        Dim beu = Application.OpenForms.OfType(Of RTFDocument).Last()
        Dim panel = beu.GetReportPanel()
        Verify(panel, "BNO", "A0860")                                  ' a code the shipped BNO list does not hold
        ' A code not held in INTEZMENYEK is refused in the same way as the BNO code.
        Verify(panel, "KGY_KOD", "000000000")
        Assert.Contains("BNO hiba: A beírt BNO szám hibás!", Dialogs.Messages)
        Assert.Contains("Intézmény kód hiba: A beírt intézmény kód hibás!", Dialogs.Messages)
        ' Both refused inputs are left empty after their messages.
        Assert.Equal({"", ""}, {panel.GetControlValue("BNO"), panel.GetControlValue("KGY_KOD")})
        Assert.DoesNotContain("A0860", Box(beu).Text)                 ' nor in the referral's diagnosis
        panel.GetControl("BNO").Text = "M54"                         ' F1 on three characters lists the codes that hold them
        GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(panel.GetControl("BNO"), {New KeyEventArgs(Keys.F1)})
        ' OpenPopup returns the list opened by F1; a second call reaches the same popup to close
        ' it.
        Assert.Contains("M5450 - Lombalgie basse", OpenPopup().Controls.OfType(Of ListView).Single().Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
        OpenPopup().Close()
        Verify(panel, "BNO", "M5450")
        ' A valid code fills BNO_NEV with its name and writes the diagnosis line into the text.
        Assert.Equal("Lombalgie basse", panel.GetControlValue("BNO_NEV"))
        Assert.Contains("Diagnózis: M5450 - Lombalgie basse", Box(beu).Text)
        panel.GetControl("BNO").Text = "M5450 - Lombalgie basse"      ' picked from the list as "code - name", the box not yet left
        ' A "code - name" value is cut back to the code in the BNO input, while the DIAG text
        ' field keeps the whole string.
        Assert.Equal({"M5450", "M5450 - Lombalgie basse"}, {panel.GetControlValue("BNO"), beu.GetTextField("DIAG")})
        Assert.DoesNotContain("basse - ", Box(beu).Text)
        ' The doctor's referral template, chosen from the document's template menu, is filled for the patient.
        PickMenu(beu, "Sablonok", "Kardiológia")
        Assert.Contains("Kérem Kiss Éva kardiológiai kivizsgálását.", Box(beu).Text)
        beu.Close() : sheet.Close()
    End Sub

    ''' <summary>
    ''' F2 in an opinion inserts the allergy list and a template text, the saved opinion keeps them,
    ''' and allergies added later show in the next insert and on a new sheet.
    ''' </summary>
    <Fact>
    Public Sub CO39_ReportInsertList_F2InTheOpinionInsertsTheAllergiesAndATemplateWhichTheSavedOpinionKeeps()
        Dialogs.Reset()
        Dim co = BeginCO()
        COData.Employee(COData.Employer(co, "Gyár Kft."), "Kiss", "Éva", "1980.02.02", "222 222 220")
        ' The doctor's text template, as the settings' template editor stores it.
        App.DBConn.RunSqlCmd("INSERT INTO Lists (Name, ListType, Code, Value) VALUES ('RTFSablonok', 'Code', 'Alkalmas', '{\rtf1\ansi A munkav\u225?llal\u243? a munkak\u246?rre alkalmas.\par}')")
        Dim alk = COData.OpenFor(co, "Btn0305", "Kiss", "Kiss Éva")
        ' The opinion has to be saved before printing opens its report form, whose Szöveg element
        ' receives the inserts.
        alk.SetControlValue("ALK_VELEMENY", "ALK_VEL", "ALKALMAS")
        Press(alk, "BtnSave")
        Press(alk, "BtnPrint")
        Dim opinion = Application.OpenForms.OfType(Of telroZo.Common.nedReports.nedReportForm).Last()
        Dim text = CType(opinion.GetReportElement("Szöveg"), RichTextBox)
        ' F2 in the opinion's text: the allergies of an employee who has none, then a template from the templates' next level.
        F2Pick(text, "Allergiák listája")
        F2Pick(text, "Szöveg sablonok ...", "Alkalmas")
        ' No allergy follows the heading: the template's text comes next.
        Dim inserted = "A beteg ismert allergiái:" & vbLf & "A munkavállaló a munkakörre alkalmas."
        Assert.Contains(inserted, text.Text)
        SaveDocument(opinion)
        opinion.Close() : alk.Close()
        ' The saved opinion, reopened from the employee's documents, keeps the inserted text.
        Dim master = COData.OpenFor(co, "Btn02", "Kiss", "Törzskarton")
        ' The opinion is the employee's only document, so it is row 0.
        CType(master.Controls.Find("_DOKUMENTUMOK", True).Single(), nedTableView).TableControl.Items(0).Selected = True
        Press(master, "_DOKOPEN")
        text = CType(Application.OpenForms.OfType(Of telroZo.Common.nedReports.nedReportForm).Last().GetReportElement("Szöveg"), RichTextBox)
        Assert.Contains(inserted, text.Text)
        ' Allergies of both kinds typed on the card are listed by the next insert.
        Dim allergies = master.FindPanel("ALLERGIAK")
        Turn(allergies)
        AddRow(allergies.FindListView("GYOGYSZ_ALLERGIAK"), "Metamizol")
        AddRow(allergies.FindListView("ALT_ALLERGIAK"), "Parlagfű")
        ' The card is saved before the next F2, so the insert reads the new allergies.
        Press(master, "BtnSave")
        F2Pick(text, "Allergiák listája")
        ' The other allergy is listed before the drug allergy.
        Assert.Contains("Parlagfű, Metamizol", text.Text)
        master.Close()
        ' A new exam sheet warns of the drug allergy on its medication page.
        Dim sheet = COData.OpenFor(co, "Btn0306", "Kiss", "Kiss Éva")
        Dim drugs = sheet.FindPanel("GYOGYSZERELES")
        Turn(drugs)
        ' If the warning control is missing, ?. passes Nothing to Assert.True and the test fails.
        Assert.True(drugs.GetControl("_GYOGYSZALLERG")?.Visible)
        sheet.Close()
    End Sub

    ''' <summary>
    ''' No entry of CO's menus opens the communicator (CO's communication button opens eMedworks), so the
    ''' test opens the window itself, as the monthly reports' test does.
    ''' </summary>
    <Fact>
    Public Sub CO42_LabResultsByEMail_AreArchivedToTheEmployeeAndShownOnTheMasterCard()
        Dialogs.Reset()
        ' Communication is switched on through the Config row given to BeginCO.
        Dim co = BeginCO("NucleusCOMMEnabled=true")
        Dim root = COData.Employee(COData.Employer(co, "Gyár Kft."), "Kiss", "Éva", "1980.02.02", "222 222 220")
        ' PdfPig builds a one-page A4 PDF with the employee's TAJ line in Helvetica, placed at
        ' (50, 720) points.
        Dim builder As New UglyToad.PdfPig.Writer.PdfDocumentBuilder
        Dim font = builder.AddStandard14Font(UglyToad.PdfPig.Fonts.Standard14Fonts.Standard14Font.Helvetica)
        builder.AddPage(UglyToad.PdfPig.Content.PageSize.A4).AddText("Beteg TAJ:222222220", 12, New UglyToad.PdfPig.Core.PdfPoint(50, 720), font)
        Dim pdf = builder.Build()
        ' The mail server keeps its data under the practice's folder, and its ports are read back
        ' from the server when the communicator and the SMTP client are set up.
        Using server As New MailServer.MailServer(Path.Combine(App.AppDataFolder, "mail"), 0, 0)
            ' CommClient points the communicator at the local server's POP3 port with the mailbox
            ' used below.
            App.DBConn.SetConfig("CommClient", $"127.0.0.1|{server.Pop3Port}|rendelo|titok|-")
            Using smtp As New System.Net.Mail.SmtpClient("127.0.0.1", server.SmtpPort), msg As New System.Net.Mail.MailMessage("eredmeny@centrumlab.hu", "rendelo@example.hu", "Laborlelet", "Mellékelve a lelet.")
                ' The PDF bytes are attached as lelet.pdf with the PDF media type, then sent
                ' through the local SMTP port.
                msg.Attachments.Add(New System.Net.Mail.Attachment(New MemoryStream(pdf), "lelet.pdf", "application/pdf"))
                smtp.Send(msg)
            End Using
            Using comm As New Global.Nucleus.NucleusComm
                comm.Show()
                Activate(comm)
                Dim status = CType(comm.Controls.Find("StatusStrip1", True).Single(), StatusStrip).Items("CommStatus")
                ' The communicator must report itself initialized before B_GetDocs is pressed.
                Assert.True(Dialogs.WaitFor(Function() status.Text = "Inicializálva"))
                Press(comm, "B_GetDocs")
                Assert.True(Dialogs.WaitFor(Function() status.Text = "Adatok fogadása kész"))
                Activate(comm)
                ' Exactly one received document is expected; it is checked so that processing
                ' takes it.
                Dim row = CType(comm.Controls.Find("ReceivedDocs", True).Single(), ListView).Items.Cast(Of ListViewItem).Single()
                row.Checked = True
                ' The answer confirms the window that processing opens.
                Dialogs.Answer(Sub(q) CType(q.AcceptButton, Button).PerformClick())
                Press(comm, "B_ProcDoc")
            End Using
        End Using
        ' The processed mail is stored with the employee's root and the type Laborlelet.
        Assert.Equal("Laborlelet", App.DBConn.RunScalarQry($"SELECT DocType FROM Dokumentumok WHERE Root={root}"))
        Dim master = COData.OpenFor(co, "Btn02", "Kiss", "Törzskarton")
        Dim docs = CType(master.Controls.Find("_DOKUMENTUMOK", True).Single(), nedTableView).Rows.Cast(Of DokumentumRec)
        Assert.Equal({"Laborlelet|laboreredmény"}, docs.Select(Function(d) $"{d.Tipus.Value}|{d.Leiras.Value}").ToArray())
        master.Close()
    End Sub

    ''' <summary>Double-clicks the row of a list.</summary>
    Private Shared Sub DoubleClick(list As ListView, item As ListViewItem)
        Turn(list)
        item.Selected = True
        Dim b = GetType(Control)
        ' Both the plain and the mouse double-click are raised, so handlers on either event run.
        ' The mouse point lies 2 pixels inside the item.
        b.GetMethod("OnDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(list, {EventArgs.Empty})
        b.GetMethod("OnMouseDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(list, {New MouseEventArgs(MouseButtons.Left, 2, item.Position.X + 2, item.Position.Y + 2, 0)})
    End Sub

    ''' <summary>A saved new exam sheet of a new employee (Kiss Éva at Gyár Kft.), with the institution 123456789 known.</summary>
    Private Shared Function NewSheet(co As Global.Nucleus.NucleusCO) As nedForm
        ' The employee and the institution are created first, and the sheet is saved at once so
        ' that it has a RecID for documents, prescriptions and visits.
        COData.Employee(COData.Employer(co, "Gyár Kft."), "Kiss", "Éva", "1980.02.02", "222 222 220")
        App.DBConn.RunSqlCmd("INSERT INTO INTEZMENYEK (KGY_KOD, KGY_NEV, INTEZMENY) VALUES ('123456789', 'Kardiológia', 'Városi Kórház')")
        Dim sheet = COData.OpenFor(co, "Btn0306", "Kiss", "Kiss Éva")
        Press(sheet, "BtnSave")
        Return sheet
    End Function

    ''' <summary>Types the value into the panel's input and leaves it (its Verify message runs).</summary>
    Private Shared Sub Verify(panel As nedFormPanel, name As String, value As String)
        Dim c = panel.GetControl(name)
        c.Text = value
        ' The text is set before OnValidated is raised, so the check sees the typed value, as it
        ' would when the user leaves the input.
        GetType(Control).GetMethod("OnValidated", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(c, {EventArgs.Empty})
    End Sub

End Class
