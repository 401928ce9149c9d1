' Drives the patient master card through the GP main window as a user would, then checks the
' result in the database, the archive folder or the printed output. Each test resets the queued
' dialog answers and starts the program with BeginGP. Most tests then create one patient with
' NewPatient, and that card form's ExtraID is the key that later queries filter on by Root or ID.
' Answers are queued before the press that raises their prompts, in the order the prompts appear.
' Forms a test opens are closed before it ends, so each later Single() lookup on
' Application.OpenForms sees only the form just opened.
Imports telroZo.Common.nedForms.Controls

''' <summary>
''' GP jobs 38, 39, 43 and 46 behind the licence gate: the master card's own work (the patient
''' deregistered from it, a child's new TAJ number, its documents and referral), saving a changed card,
''' and printing it.
''' </summary>
Public Class GPAdminMasterCardTests

    <Fact>
    Public Sub GP38_Deregistration_ClosesTheMasterCard()
        ' Reset clears answers and messages left by an earlier test, so the queued answers and the
        ' Messages assertions belong to this test alone.
        Dialogs.Reset()
        Dim gp = BeginGP()
        Dim card = NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
        ' The Yes is queued ahead of the press that asks for it. The deregistration date and
        ' reason are then entered on the REGISZTER panel and saved.
        Dialogs.Answer(DialogResult.Yes)      ' deregister?
        Press(card, "TKKijelentkezes")
        card.SetControlValue("REGISZTER", "KIJELENT_IDO", Today.ToString("yyyy.MM.dd"))
        card.FindPanel("REGISZTER").SetComboValue("KIJELENT_JC", "2")
        Press(card, "BtnSave")
        ' The date is entered in the yyyy.MM.dd form, but DateClose is compared in the yyyyMMdd
        ' form, without separators.
        Assert.Equal(Today.ToString("yyyyMMdd"), CStr(App.DBConn.RunScalarQry($"SELECT DateClose FROM Kartonok WHERE Root={card.ExtraID}")))
        ' The deregistration date must also reach the card's XML data, looked up by the card's own
        ' ID rather than by Root.
        Assert.Contains("KIJELENT_IDO", App.DBConn.GetDataXML($"ID={card.ExtraID}"))
        card.Close()
    End Sub

    <Fact>
    Public Sub GP38_ChildsNewTaj_TakesThePlaceOfTheTemporaryNumber()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Dim card = NewPatient(gp, "Minta", "Kata", Today.AddYears(-1).ToString("yyyy.MM.dd"), "2 - Nő", "800 000 006")
        ' The callback fills the TAJ dialog opened by "Új TAJ rögzítése" with the new number and
        ' confirms it with OK.
        Dialogs.Answer(Sub(f)
                           f.Controls.Find("TAJSZAM", True).Single().Text = "111 111 110"
                           PressCaption(f, "OK")
                       End Sub)
        PressCaption(card, "Új TAJ rögzítése")
        ' Exactly one TAJ row must be left for the card, holding the new number, so the first
        ' number is replaced rather than added beside it.
        Assert.Equal({"111 111 110"}, App.DBConn.RunSqlToList($"SELECT TAJ FROM TAJ WHERE Root={card.ExtraID}"))
        Assert.Contains("TAJSZAM=""111 111 110""", App.DBConn.GetDataXML($"Root={card.ExtraID} AND RecordType='SzemAdatok'"))
        card.Close()
    End Sub

    <Fact>
    Public Sub GP38_TajChange_F4GivesTheCardANewNumberAndATakenOneLinksTheCards()
        Dialogs.Reset()
        Dim gp = BeginGP()
        ' This patient exists only so that 333 333 330 is held by another card; its ExtraID is
        ' kept to check the link at the end.
        Dim first = NewPatient(gp, "Teszt", "Tamás", "1960.02.02", "1 - Férfi", "333 333 330")
        Dim other = first.ExtraID
        first.Close()
        Dim card = NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
        Dim root = card.ExtraID
        ' OnKeyDown is protected on Control, so it is reached through reflection.
        ' MethodInfo.Invoke dispatches virtually, so the TAJ field's own override handles F4 as if
        ' the key had been pressed.
        Dim f4 = GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dialogs.TypeIn("249 173 859")
        f4.Invoke(card.FindPanel("SZEMADAT").GetControl("TAJSZAM"), {New KeyEventArgs(Keys.F4)})
        card.Close()
        ' The card is found by its new number and opens showing it.
        Dim listed As String() = Nothing
        ' The search form gets the number without spaces; its list's second column is captured to
        ' show that the stored number carries spaces.
        Dialogs.Answer(Sub(f)
                           f.Controls.OfType(Of TextBox)().First().Text = "249173859"
                           listed = f.Controls.OfType(Of ListView)().First().Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(1).Text).ToArray()
                           f.DialogResult = DialogResult.OK
                       End Sub)
        Click(gp.MainMenu, "Btn02")
        Assert.Equal({"249 173 859"}, listed)
        ' The search's OK opens the found card, now the only nedForm. It must be the same card
        ' (same ExtraID), and it must show the new number.
        card = Application.OpenForms.OfType(Of nedForm)().Single()
        Assert.Equal(root, card.ExtraID)
        Assert.Equal("249 173 859", card.GetControlValue("SZEMADAT", "TAJSZAM"))
        ' A number another card holds, confirmed, ties the card to that card's person.
        Dialogs.TypeIn("333 333 330")
        Dialogs.Answer(DialogResult.Yes)
        f4.Invoke(card.FindPanel("SZEMADAT").GetControl("TAJSZAM"), {New KeyEventArgs(Keys.F4)})
        Assert.Contains("TAJSZAM=""333 333 330""", App.DBConn.GetDataXML($"Root={root} AND RecordType='SzemAdatok'"))
        ' After the link, the card's SzemKarton row points to a TAJ row whose Root is the first
        ' patient's card.
        Assert.Equal(other, CLng(App.DBConn.RunScalarQry($"SELECT T.Root FROM SzemKarton S INNER JOIN TAJ T ON T.ID=S.SZID WHERE S.KID={root}")))
        card.Close()
    End Sub

    <Fact>
    Public Sub GP39_SaveCard_KeepsTheChangedData()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Dim card = NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
        ' Two panels are changed before a single save, and each is checked in its own record type,
        ' SzemAdatok and Elerhet.
        card.SetControlValue("SZEMADAT", "ANYJA_NEVE", "Anya Anna")
        card.SetControlValue("ELERHETOSEG", "TELEFON", "06-30-123-4567")
        Press(card, "BtnSave")
        Assert.Contains("Anya Anna", App.DBConn.GetDataXML($"Root={card.ExtraID} AND RecordType='SzemAdatok'"))
        Assert.Contains("06-30-123-4567", App.DBConn.GetDataXML($"Root={card.ExtraID} AND RecordType='Elerhet'"))
        ' Mistakes: a wrong TAJ is told as it is entered (GP 38), a card with an emptied mandatory name is not saved.
        Dim taj = card.FindPanel("SZEMADAT").GetControl("TAJSZAM")
        taj.Text = "204 060 801"
        ' Setting Text alone runs no validation, so OnValidated is invoked through reflection, as
        ' OnKeyDown is above. The field's check must then report the number as "hibás".
        GetType(Control).GetMethod("OnValidated", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(taj, {EventArgs.Empty})
        Assert.Contains(Dialogs.Messages, Function(m) m.Contains("(204 060 801) hibás"))
        ' With the mandatory family name emptied, the save must stop with a message, and the
        ' stored data must still hold the earlier name "Minta".
        card.SetControlValue("SZEMADAT", "CSALADI_NEV", "")
        Press(card, "BtnSave")
        Assert.Contains(Dialogs.Messages, Function(m) m.Contains("kötelező adatai nincsenek kitöltve"))
        Assert.Contains("Minta", App.DBConn.GetDataXML($"Root={card.ExtraID} AND RecordType='SzemAdatok'"))
        card.Close()
    End Sub

    <Fact>
    Public Sub GP43_Documents_ListedOnTheCardAndOneDeleted()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Dim root = NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110").ExtraID
        ' The card opened by NewPatient is closed, so the card reopened from the search is the
        ' only nedForm.
        Application.OpenForms.OfType(Of nedForm)().Single().Close()
        Dim scan = Path.Combine(App.AppDataFolder, "lelet.pdf")
        ' The file only needs a PDF header. The same file is archived twice, each time with its
        ' own type, description and date.
        File.WriteAllText(scan, "%PDF-1.4")
        App.AddFileToArchive(root, 0, scan, "Lelet", "Röntgen lelet", "2024.03.01", 0)
        App.AddFileToArchive(root, 0, scan, "Zárójelentés", "Belgyógyászat", "2024.05.01", 0)
        Dialogs.Answer(DialogResult.OK)       ' the patient search: the patient
        Click(gp.MainMenu, "Btn02")
        Dim card = Application.OpenForms.OfType(Of nedForm)().Single()
        Dim docs = CType(card.FindPanel("DOKUMENTUMOK").GetControl("_DOKUMENTUMOK"), nedTableView).TableControl
        ' The third column holds the descriptions, and the expected order puts the later-dated
        ' document first.
        Assert.Equal({"Belgyógyászat", "Röntgen lelet"}, docs.Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(2).Text))
        ' ArchiveFile is stored with backslashes, relative to the archive folder. It is converted
        ' to the running system's separator before checking that the file exists.
        Dim archived = Path.Combine(App.ArchiveFolder, CStr(App.DBConn.RunScalarQry("SELECT ArchiveFile FROM Dokumentumok WHERE Description='Röntgen lelet'")).Replace("\"c, Path.DirectorySeparatorChar))
        Assert.True(File.Exists(archived))
        ' Item 1 is the Röntgen lelet whose archived file was just located. Deleting it must
        ' remove its row, its file and its list item.
        docs.Items(1).Selected = True
        Press(card, "DokDelete")
        Assert.Equal({"Belgyógyászat"}, App.DBConn.RunSqlToList($"SELECT Description FROM Dokumentumok WHERE Root={root}"))
        Assert.False(File.Exists(archived))
        Assert.Equal(1, docs.Items.Count)
        ' A scanned file is taken into the archive from the card.
        Dialogs.Answer(Sub(d) PickFile(d, scan))
        Dialogs.Answer(Sub(d) Press(d, "OPT3"))           ' its type: Lelet
        Dialogs.TypeIn("Laborlelet")
        Press(card, "DokScanIn")
        Assert.Contains("Laborlelet", App.DBConn.RunSqlToList($"SELECT Description FROM Dokumentumok WHERE Root={root}"))
        ' A referral written from the card (Beutaló) belongs to its patient.
        PickTemplate("Beut")
        Press(card, "BeutaloIras")
        Dim referral = Application.OpenForms.OfType(Of RTFDocument)().Last()
        Assert.Equal(root, referral.RootID)
        Assert.Contains("Név: Minta Mária", PlainText(referral.Rtf))
        referral.Close()
        card.Close()
    End Sub

    <Fact>
    Public Sub GP43_SheetDocuments_TheToolBarReloadsTheListWithThePick()
        Dialogs.Reset()
        Dim gp = BeginGP()
        NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110").Close()
        Dim sheet = SheetFor(gp, "Btn03")
        Press(sheet, "BtnSave")
        PickTemplate("Orvosi igazolás")
        Press(sheet, "UjIrat")
        Dim report = Application.OpenForms.OfType(Of telroZo.Common.nedReports.nedReportForm)().Last()
        SaveDocument(report)
        report.Close()
        Dim table = CType(sheet.FindPanel("DOKUMENTUMOK").GetControl("_DOKUMENTUMOK"), nedTableView)
        Turn(table)
        ' listed is a function, so each call reads the table's current items. An empty list joins
        ' to "", which is what the filter check below expects.
        Dim listed = Function() String.Join("|", table.TableControl.Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(2).Text))
        ' The tool bar's reload lists the saved certificate. Picking "Beutaló" then shows nothing,
        ' since no referral was written, and "Minden dokumentum" brings the certificate back.
        TableTool(table, "Dok.lista frissítése")
        Assert.Equal("Orvosi igazolás", listed())
        Dim pick = table.Controls.OfType(Of ToolStrip)().Single().Items.OfType(Of ToolStripComboBox)().Single()
        pick.SelectedItem = "Beutaló"
        Assert.Equal("", listed())
        pick.SelectedItem = "Minden dokumentum"
        Assert.Equal("Orvosi igazolás", listed())
        sheet.Close()
    End Sub

    <Fact>
    Public Sub GP46_PrintCard_WritesThePatientsCard()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Dim card = NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
        ' The workplace saved on the card is printed with its address.
        card.SetControlValue("MUNKAHELY", "MUNKAHELY", "Zöldség Kft.")
        card.SetControlValue("MUNKAHELY", "IR_SZAM", "1011")
        card.SetControlValue("MUNKAHELY", "HELYSEG", "Budapest")
        card.SetControlValue("MUNKAHELY", "CIMSOR1", "Fő utca 1.")
        card.SetControlValue("KORELOZMENYEK", "KORELOZMENYEK", "Appendectomia 1975-ben.")
        Press(card, "BtnSave")
        ' Temp .rtf files present before printing are recorded, so Except(...).Single() finds the
        ' printed card as the one new file. Any second new file fails the test.
        Dim before = Directory.GetFiles(Path.GetTempPath(), "*.rtf")
        Dialogs.Answer(DialogResult.OK)       ' what to print: the ticked parts
        Press(card, "BtnPrint")
        Dim printed = Directory.GetFiles(Path.GetTempPath(), "*.rtf").Except(before).Single()
        Dim text = PlainText(File.ReadAllText(printed))
        Assert.Contains("Minta Mária", text)
        Assert.Contains("111 111 110", text)
        ' \s* lets each label match its value across any spacing or line breaks in the text taken
        ' from the RTF.
        Assert.Matches("Munkahely neve:\s*Zöldség Kft\.\s*Címe:\s*1011 Budapest, Fő utca 1\.", text)
        Assert.Contains("Appendectomia 1975-ben.", text)
        card.Close()
        ' A visit sheet prints as the outpatient sheet (VLAP1) with its diagnosis, a nurse diary entry as the care sheet (VLAP2).
        For Each c In {("Btn03", "BETEGFORGNAPLO", "Ambuláns lap", "I10H0"), ("NEWNN", "NOVERNAPLO", "Ápolási ellátási lap", "Minta Mária")}
            Dim sheet = SheetFor(gp, c.Item1, c.Item2)
            sheet.FindPanel(c.Item2).SetComboValue("ELL_TIP", "4")
            ' When FindPanel returns Nothing for ORVOSIVELEMENY, the null-conditional call skips
            ' the diagnosis row, so one loop body serves both sheets.
            sheet.FindPanel("ORVOSIVELEMENY")?.AddRowToListview("DIAGNOZIS", {"", "Magas vérnyomás", "I10H0", ""})
            Press(sheet, "BtnSave")
            Press(sheet, "BtnPrint")
            Dim doc = Application.OpenForms.OfType(Of RTFDocument)().Last()
            PrintedPdf(PrintOut(doc), c.Item3, "Minta Mária", c.Item4)
            doc.Close()
            sheet.Close()
        Next
    End Sub

End Class
