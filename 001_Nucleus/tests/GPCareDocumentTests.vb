' Drives the GP program through its windows to make documents from templates, then checks their
' text in the forms, in the database and in the printed PDF. Begin resets the dialogs, starts GP
' and creates one patient, writing three permanent prescriptions through Permanent. It closes the
' card and returns the patient's root. Dialog answers and template picks are queued before the
' click or button press that opens those dialogs. Text reads a report element as a RichTextBox,
' and the asserts compare against it.
Imports telroZo.Common.nedReports

''' <summary>
''' GP job 9 behind the licence gate: documents from the templates (Btn05 and the cards' buttons),
''' the envelope, the drug-export certificate, the GP certificates (HaziorvIg, HaziorvIg2), the
''' referral from a visit sheet, the DÖR override statement (TDBtn2) and a report's F2 insert list (RptF2List).
''' </summary>
Public Class GPCareDocumentTests

    ''' <summary>A permanent prescription of the patient as the prescribing stores it (drugs' TTT start with 2, aids' with 4).</summary>
    Private Shared Sub Permanent(root As Long, ttt As String, name As String, dose As String)
        ' The returned id is the new record's key. The Receptek row inserted next points at it and
        ' at the patient's root, so each prescription needs both statements.
        Dim id = App.DBConn.RunSqlAddRecord("Recept", 1, ttt, root, 0, $"<Record GYOGYSZER_NEV=""{name}"" DOZIS=""{dose}"" />")
        App.DBConn.RunSqlCmd($"INSERT INTO Receptek (RecordID, Root, Parent, Type, Status) VALUES ({id}, {root}, 0, 'A', 0)")
    End Sub

    ''' <summary>
    ''' CType throws InvalidCastException if the element is not a RichTextBox, so only rich-text
    ''' elements can be read this way.
    ''' </summary>
    Private Shared Function Text(report As nedReportForm, element As String) As String
        Return CType(report.GetReportElement(element), RichTextBox).Text
    End Function

    ''' <summary>Begins GP with one patient (with two permanent drugs and one aid) whose card is closed; returns the patient's root.</summary>
    Private Shared Function Begin(ByRef gp As Global.Nucleus.NucleusGP) As Long
        Dialogs.Reset()
        gp = BeginGP()
        Dim card = NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
        ' Two drugs and one aid. Later asserts expect the drugs listed as ALGOPYRIN then BERODUAL,
        ' and the aid outside the drug list.
        Permanent(card.ExtraID, "200000011", "ALGOPYRIN 500 MG TABLETTA", "3x1")
        Permanent(card.ExtraID, "200000022", "BERODUAL INHALÁCIÓS OLDAT", "2x2 puff")
        Permanent(card.ExtraID, "400000033", "VÉRCUKORMÉRŐ TESZTCSÍK", "naponta 2")
        card.Close()
        ' ExtraID is still read from the closed form object and returned as the root that later
        ' lookups use.
        Return card.ExtraID
    End Function

    <Fact>
    Public Sub GP09_NewDocument_FromTheTemplates_FillsThePatientsData()
        Dim gp As Global.Nucleus.NucleusGP = Nothing
        ' The returned root is not needed here, only the started GP.
        Begin(gp)
        Dim offered As New List(Of String)
        ' The offered list is filled with the names PickTemplate sees, so it is passed before
        ' Btn05 opens the template choice.
        PickTemplate("Orvosi igazolás", offered)
        Dialogs.Answer(DialogResult.OK)                               ' the patient search
        Click(gp.MainMenu, "Btn05")
        Assert.Contains("Boríték", offered)
        Assert.DoesNotContain("Beut", offered)                        ' referrals are written on a visit sheet
        Dim report = Application.OpenForms.OfType(Of nedReportForm)().Last()
        Assert.Contains("Név: Minta Mária", Text(report, "TEXT1"))
        Assert.Contains("TAJ szám: 111 111 110", Text(report, "TEXT1"))
        ' The user writes the certificate's long line; the page prints it whole (wrapped), the text page without a caption.
        Dim page = CType(report.GetReportElement("TEXT1"), RichTextBox)
        Dim line = "Igazolom, hogy nevezett 2024. március 4. és 2024. március 8. között, öt munkanapon át betegsége miatt háziorvosi kezelés alatt állt, otthonában feküdt, ezért ezen a héten nem járhatott munkába."
        ' This selects the placeholder and overwrites it through SelectedText, as typing would. If
        ' the placeholder is missing, IndexOf gives -1 and Select throws.
        page.Select(page.Text.IndexOf("Igazolom, hogy nevezett ..."), "Igazolom, hogy nevezett ...".Length)
        page.SelectedText = line
        ' PrintedPdf returns the printed text, and the element name TEXT1 must not appear in it.
        Assert.DoesNotContain("TEXT1", PrintedPdf(PrintOut(report), "Név: Minta Mária", "TAJ szám: 111 111 110", line))
        report.Close()
    End Sub

    <Fact>
    Public Sub GP09_ReportF2_InsertsAnEarlierCertificateTheDrugsAndTheHistoryWhichStaySaved()
        Dim gp As Global.Nucleus.NucleusGP = Nothing
        Dim root = Begin(gp)
        ' GP 40: the medical history typed on the master card.
        gp.OpenTorzsKartonByRoot(root)
        Dim card = Application.OpenForms.OfType(Of nedForm)().Last()
        ' The value goes to the KORELOZMENYEK control of the KORELOZMENYEK panel and is saved
        ' before any certificate is written.
        card.SetControlValue("KORELOZMENYEK", "KORELOZMENYEK", "Appendectomia 1975-ben.")
        Press(card, "BtnSave")
        card.Close()
        ' These flags reach the non-public OnKeyDown, so a key press is raised without the control
        ' having focus.
        Dim nf = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim line = "Igazolom, hogy nevezett március 4-től 8-ig otthonában feküdt."
        ' Order matters: the True pass writes and saves a certificate, and the False pass inserts
        ' that saved certificate through F2.
        For Each earlier In {True, False}
            PickTemplate("Orvosi igazolás")
            Dialogs.Answer(DialogResult.OK)                           ' the patient search
            Click(gp.MainMenu, "Btn05")
            Dim report = Application.OpenForms.OfType(Of nedReportForm)().Last()
            Dim page = CType(report.GetReportElement("TEXT1"), RichTextBox)
            If earlier Then
                page.Select(page.Text.IndexOf("Igazolom, hogy nevezett ..."), "Igazolom, hogy nevezett ...".Length)
                page.SelectedText = line
            Else
                ' F2 in the new certificate's text: the earlier certificate is copied in (its second-level list), then the drugs.
                GetType(Control).GetMethod("OnKeyDown", nf).Invoke(page, {New KeyEventArgs(Keys.F2)})
                Dim list = OpenPopup().Controls.OfType(Of ListView).Single()
                ' Adding or removing an insert entry changes this count of 17.
                Assert.Equal(17, list.Items.Count)
                Assert.Equal({"Mai dátum", "Továbbküldés iránya", "Szöveg sablonok ...", "Korábbi dokumentumok bemásolása"}, list.Items.Cast(Of ListViewItem).Take(4).Select(Function(i) i.Text))
                list.Items.Cast(Of ListViewItem).Single(Function(i) i.Text = "Korábbi dokumentumok bemásolása").Selected = True
                ' The first Pick replaces the list's items with the earlier documents, and the
                ' second Pick copies in the selected one.
                Run(OpenPopup(), "Pick")
                ' Each entry is the date and the title, e.g. "2025.03.04 - Orvosi igazolás". There
                ' is only one entry, since only the first pass had saved a certificate.
                Assert.Equal({Today.ToString("yyyy.MM.dd") & " - Orvosi igazolás"}, list.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
                Run(OpenPopup(), "Pick")
                Assert.Contains(line, Text(report, "TEXT1"))
                ' The element is looked up again before the further F2 picks that append the drug
                ' list and the history.
                page = CType(report.GetReportElement("TEXT1"), RichTextBox)
                F2Pick(page, "Állandó gyógyszerek listája")
                Assert.Contains("ALGOPYRIN 500 MG TABLETTA", Text(report, "TEXT1"))
                F2Pick(page, "Kórelőzmények")
                Assert.Contains("Appendectomia 1975-ben.", Text(report, "TEXT1"))
            End If
            ' Both passes save, which gives the two documents counted on the card later.
            SaveDocument(report)
            report.Close()
        Next
        ' A new visit sheet has no documents of its own yet (GP 43).
        Dim sheet = SheetFor(gp, "Btn03")
        Assert.Empty(CType(sheet.FindPanel("DOKUMENTUMOK").GetControl("_DOKUMENTUMOK"), telroZo.Common.nedForms.Controls.nedTableView).TableControl.Items)
        sheet.Close()
        ' The certificate opened again from the card's documents shows the insertions.
        gp.OpenTorzsKartonByRoot(root)
        card = Application.OpenForms.OfType(Of nedForm)().Last()
        Dim docs = CType(card.FindPanel("DOKUMENTUMOK").GetControl("_DOKUMENTUMOK"), telroZo.Common.nedForms.Controls.nedTableView).TableControl
        ' The first row must be the second-pass certificate, because only it holds the drugs and
        ' the history as well as the line.
        Assert.Equal(2, docs.Items.Count)
        docs.Items(0).Selected = True
        Press(card, "DokOpen")
        Dim reopened = Application.OpenForms.OfType(Of nedReportForm)().Last()
        Assert.Contains(line, Text(reopened, "TEXT1"))
        Assert.Contains("ALGOPYRIN 500 MG TABLETTA", Text(reopened, "TEXT1"))
        Assert.Contains("Appendectomia 1975-ben.", Text(reopened, "TEXT1"))
        reopened.Close()
        card.Close()
    End Sub

    <Fact>
    Public Sub GP09_TextTemplates_MadeInTheSettingsAreOfferedByF2AndTheReferralsMenu()
        Dim gp As Global.Nucleus.NucleusGP = Nothing
        Dim root = Begin(gp)
        ' RTFSablonok holds the text templates, RTFSablonokB the referral ones and RTFSablonokI
        ' the certificate ones. <#KORELOZMENYEK> and [#BETEG_NEVE] are filled with the history and
        ' the patient's name, as the asserts show.
        MakeTemplate(gp.MainMenu, "RTFSablonok", "Kontroll", "Kontroll egy hét múlva. <#KORELOZMENYEK> Visszavárjuk.")
        MakeTemplate(gp.MainMenu, "RTFSablonokB", "Sürgős", "Sürgős vizsgálatot kérek. <#KORELOZMENYEK> Köszönöm.")
        MakeTemplate(gp.MainMenu, "RTFSablonokB", "Konzílium", "Konzíliumot kérek.")
        MakeTemplate(gp.MainMenu, "RTFSablonokI", "Iskola", "Igazolom, hogy [#BETEG_NEVE] iskolába járhat.")
        ' GP 40: the history typed on the master card goes into both templates as text.
        gp.OpenTorzsKartonByRoot(root)
        Dim card = Application.OpenForms.OfType(Of nedForm)().Last()
        card.SetControlValue("KORELOZMENYEK", "KORELOZMENYEK", "Appendectomia 1975-ben.")
        Press(card, "BtnSave")
        ' The template is chosen before BeutaloIras opens the referral.
        PickTemplate("Beut")
        Press(card, "BeutaloIras")
        Dim referral = Application.OpenForms.OfType(Of RTFDocument)().Last()
        PickMenu(referral, "Sablonok", "Sürgős")
        Assert.Contains("Sürgős vizsgálatot kérek.", PlainText(referral.Rtf))
        Assert.Contains("Appendectomia 1975-ben.", PlainText(referral.Rtf))
        ' The template goes in as formatted text, so no raw RTF header may show in the plain text.
        Assert.DoesNotContain("{\rtf", PlainText(referral.Rtf))
        referral.Close()
        card.Close()
        ' The certificate from a certificate template: "Új irat" offers it and, opened, the templates.
        PickTemplate("OrvIgaz_F1")
        Dialogs.Answer(DialogResult.OK)                           ' the patient search
        ' The answers are queued in order: the patient search first, then the certificate-template
        ' choice, which presses Iskola.
        Dialogs.Answer(Sub(f) PressCaption(f, "Iskola"))
        Click(gp.MainMenu, "Btn05")
        Dim cert = Application.OpenForms.OfType(Of nedReportForm)().Last()
        Assert.Contains("Igazolom, hogy Minta Mária iskolába járhat.", Text(cert, "Szöveg"))
        cert.Close()
        ' The visit sheet's referral button: the referral templates as its menu.
        Dim sheet = SheetFor(gp, "Btn03")
        Press(sheet, "BtnSave")
        ' The menu holds only the RTFSablonokB templates, sorted even though they were made in the
        ' reverse order, so item 1 is Sürgős.
        Dim menu = sheet.Controls.Find("_BEUTBTN", True).Single().ContextMenuStrip.Items
        Assert.Equal({"Konzílium", "Sürgős"}, menu.Cast(Of ToolStripItem).Select(Function(i) i.Text))
        menu(1).PerformClick()
        Dim fromMenu = Application.OpenForms.OfType(Of RTFDocument)().Last(), drawn = PlainText(fromMenu.Rtf)
        ' The inserted text must lie after "Beutaló diagnózis" and before today's date.
        Assert.InRange(drawn.IndexOf("Sürgős vizsgálatot kérek."), drawn.IndexOf("Beutaló diagnózis"), drawn.IndexOf(Today.ToString("yyyy.MM.dd")))
        PickMenu(fromMenu, "Sablonok", "Konzílium")                ' a second pick goes after the first template's end
        Assert.Matches("Köszönöm\.\s*Konzíliumot kérek\.", PlainText(fromMenu.Rtf))
        fromMenu.Close()
        sheet.Close()
        PickTemplate("Orvosi igazolás")
        Dialogs.Answer(DialogResult.OK)                           ' the patient search
        Click(gp.MainMenu, "Btn05")
        Dim report = Application.OpenForms.OfType(Of nedReportForm)().Last()
        Dim body = CType(report.GetReportElement("TEXT1"), RichTextBox)
        ' A zero-length selection at the line feed before "Budapest," sets the insertion point
        ' without replacing anything.
        body.Select(body.Text.IndexOf(vbLf & "Budapest,"), 0)     ' the empty line above the date
        F2Pick(body, "Szöveg sablonok ...", "Kontroll")
        ' The same template is picked twice. The second copy goes after the end of the first, so
        ' "Visszavárjuk." comes before the next "Kontroll egy hét múlva.".
        F2Pick(body, "Szöveg sablonok ...", "Kontroll")
        Assert.Matches("Visszavárjuk\.\s*Kontroll egy hét múlva\.", Text(report, "TEXT1"))
        Assert.Contains("Appendectomia 1975-ben.", Text(report, "TEXT1"))
        Assert.DoesNotContain("{\rtf", Text(report, "TEXT1"))
        report.Close()
    End Sub

    <Fact>
    Public Sub GP09_Envelope_HasThePracticeAsSenderAndWantsAnAddressee()
        Dim gp As Global.Nucleus.NucleusGP = Nothing
        Begin(gp)
        PickTemplate("Boríték")
        ' The sender is the practice; an envelope without an addressee is refused, one with the typed-in addressee printed.
        Dim sender As String = ""
        ' The handler reads the sender box (the second text box) at once. The clicks run later
        ' through BeginInvoke, after the handler has returned: first with no addressee, which
        ' brings the warning, then with the typed address, then the dialog is closed.
        Dialogs.Answer(Sub(f)
                           Dim boxes = f.Controls.OfType(Of FlowLayoutPanel)().Single().Controls.OfType(Of TextBox)().ToList()
                           sender = boxes(1).Text
                           f.BeginInvoke(Sub()
                                             ButtonOf(f, "Nyomtatás").PerformClick()
                                             boxes(0).Text = "Minta Mária" & vbCrLf & "1011 Budapest, Fő utca 2."
                                             ButtonOf(f, "Nyomtatás").PerformClick()
                                             f.Close()
                                         End Sub)
                       End Sub)
        ' The time is taken before the click, so PrintedPdf checks only PDFs printed after it.
        Dim since = Date.Now
        Click(gp.MainMenu, "Btn05")
        ' The sender box holds the practice's name, street and town on separate lines.
        Assert.Equal("Teszt Háziorvosi Praxis" & vbCrLf & "Fő utca 1." & vbCrLf & "1011 Budapest", sender)
        Assert.Contains(Dialogs.Messages, Function(m) m.Contains("Adja meg a címzettet!"))
        PrintedPdf(since, "Minta Mária 1011 Budapest, Fő utca 2.", "Teszt Háziorvosi Praxis")
    End Sub

    <Fact>
    Public Sub GP09_DrugExportCertificate_PrintsOnePerTickedDrug()
        Dim gp As Global.Nucleus.NucleusGP = Nothing
        Begin(gp)
        PickTemplate("Gyógyszer kiviteli igazolás")
        Dialogs.Answer(DialogResult.OK)                               ' the patient search
        Dialogs.Answer(Sub(f)
                           Dim p = f.Controls.OfType(Of nedFormPanel)().Single()
                           ' The first two items are ticked. The print expects one certificate per
                           ' ticked drug, one each for ALGOPYRIN and BERODUAL.
                           CType(p.GetControl("GYLIST"), ListView).Items(0).Checked = True
                           CType(p.GetControl("GYLIST"), ListView).Items(1).Checked = True
                           p.SetControlValue("IGSZAM", "AB123456")
                           ButtonOf(f, "OK").PerformClick()
                       End Sub)
        Click(gp.MainMenu, "Btn05")
        Dim report = Application.OpenForms.OfType(Of nedReportForm)().Last()
        ' An ordinal comparison matches the accented name exactly.
        Assert.Contains("Gyógyszer: ALGOPYRIN 500 MG TABLETTA", Text(report, "TEXT"), StringComparison.Ordinal)
        Assert.Contains("Útlevél / igazolvány: AB123456", Text(report, "TEXT"))
        Assert.Contains("Név: Minta Mária", Text(report, "TEXT"))
        PrintedPdf(PrintOut(report), "Gyógyszer: ALGOPYRIN 500 MG TABLETTA", "Gyógyszer: BERODUAL INHALÁCIÓS OLDAT")
        report.Close()
    End Sub

    <Fact>
    Public Sub GP09_GPCertificate_FromTheCard_ListsThePermanentDrugs()
        Dim gp As Global.Nucleus.NucleusGP = Nothing
        Dim root = Begin(gp)
        gp.OpenTorzsKartonByRoot(root)
        Dim card = Application.OpenForms.OfType(Of nedForm)().Last()
        Dim listed As Integer
        Dialogs.Answer(Sub(f)
                           listed = CType(f.Controls.OfType(Of nedFormPanel)().Single().GetControl("GYLIST"), ListView).Items.Count
                           ButtonOf(f, "OK").PerformClick()
                       End Sub)
        Press(card, "PrintHaziorvIg")
        ' GYLIST offers only the two drugs. The aid is not in it and is shown separately in
        ' ALL_SEGESZK.
        Assert.Equal(2, listed)
        Dim report = Application.OpenForms.OfType(Of nedReportForm)().Last()
        ' Trim and splitting on line feeds give one numbered "n. name - dose" line per drug.
        Assert.Equal({"1. ALGOPYRIN 500 MG TABLETTA - 3x1", "2. BERODUAL INHALÁCIÓS OLDAT - 2x2 puff"}, Text(report, "ALL_GYOGYSZ").Trim().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries))
        Assert.Contains("VÉRCUKORMÉRŐ TESZTCSÍK", Text(report, "ALL_SEGESZK"))
        Assert.Contains("Név: Minta Mária", Text(report, "TEXT1"))
        report.Close()
        card.Close()
    End Sub

    <Fact>
    Public Sub GP09_GPCertificate2_ListsDrugsAndAidsTogether()
        Dim gp As Global.Nucleus.NucleusGP = Nothing
        Begin(gp)
        PickTemplate("Háziorvosi igazolás (gyógyszerek és segédeszközök)")
        Dialogs.Answer(DialogResult.OK)                               ' the patient search
        Dialogs.Answer(Sub(f)
                           Dim p = f.Controls.OfType(Of nedFormPanel)().Single()
                           ' Unticking the first item drops ALGOPYRIN, so the numbering starts at
                           ' BERODUAL, and the aid is listed in the same element.
                           CType(p.GetControl("GYLIST"), ListView).Items(0).Checked = False
                           ButtonOf(f, "OK").PerformClick()
                       End Sub)
        Click(gp.MainMenu, "Btn05")
        Dim report = Application.OpenForms.OfType(Of nedReportForm)().Last()
        Dim list = Text(report, "ALL_GYOGYSZ")
        Assert.DoesNotContain("ALGOPYRIN", list)
        Assert.Contains("1. BERODUAL INHALÁCIÓS OLDAT - 2x2 puff", list)
        Assert.Contains("VÉRCUKORMÉRŐ TESZTCSÍK - naponta 2", list)
        report.Close()
    End Sub

    <Fact>
    Public Sub GP09_Referral_FromTheSavedVisitSheet_NamesThePatientAndIsSentFromTheList()
        Dim gp As Global.Nucleus.NucleusGP = Nothing
        Begin(gp)
        TakeOverUpdates("Nucleus.GP.update.xml")                      ' the institutions the update site ships
        Dialogs.Answer(DialogResult.OK)                               ' the patient search
        Click(gp.MainMenu, "Btn03")
        Dim sheet = Application.OpenForms.OfType(Of nedForm)().Last()
        Press(sheet, "BtnSave")
        Dim offered As New List(Of String)
        PickTemplate("Beut", offered)
        Press(sheet, "_BEUTBTN")
        Assert.DoesNotContain("Orvosi igazolás", offered)
        Dim doc = Application.OpenForms.OfType(Of RTFDocument)().Last()
        Assert.Contains("Név: Minta Mária", PlainText(doc.Rtf))
        Assert.Contains("Területi ellátásra kötelezett", PlainText(doc.Rtf))
        Assert.Contains("Dr. Teszt Elek (12345)", PlainText(doc.Rtf))
        ' The insert menu's quick fill: the reason and the institution go to the referral's panel, the ticked sections into its text.
        Dialogs.Answer(Sub(f)
                           Dim w = f.Controls.OfType(Of nedFormPanel)().Single()
                           ' P1 and P8 tick the sections that go into the text. "Jelen panaszok:"
                           ' is not ticked, so it must be absent, and TOV_IR's code is carried
                           ' into KGY_KOD.
                           w.SetControlValue("TOV_OK", "4 - Konzílium")
                           w.SetComboValue("TOV_IR", "090000016")
                           w.SetControlValue("P1", "True")
                           w.SetControlValue("P1P", "-- Intézet neve --")
                           w.SetControlValue("P8", "True")
                           PressCaption(f, "OK")
                       End Sub)
        PickMenu(doc, "Beszúrás", "Beutaló gyorskitöltés")
        Assert.Contains("Tisztelt Debreceni Egyetem Klinikai Központ, Belgyógyászat,", PlainText(doc.Rtf))
        Assert.Contains("ALGOPYRIN 500 MG TABLETTA", PlainText(doc.Rtf))
        Assert.DoesNotContain("Jelen panaszok:", PlainText(doc.Rtf))
        Assert.Equal({"4 - Konzílium", "090000016"}, {doc.GetReportPanel().GetControlValue("TOV_OK"), doc.GetReportPanel().GetControlValue("KGY_KOD")})
        ' GP 43: the referral's panel orders the transport to the institution.
        Dim panel = doc.GetReportPanel()
        panel.SetControlValue("KGY_NEV", "Szent Imre Kórház")
        ' A transport means is chosen here. The B300 report checked at the end expects this
        ' referral's line.
        CType(panel.GetControl("TOV_ESZK"), ComboBox).SelectedIndex = 1
        Press(doc, "_BETSZUT")
        Dim order = Application.OpenForms.OfType(Of nedReportForm)().Last()
        Assert.Equal("Szent Imre Kórház", order.GetReportElement("HOVA").Text)
        order.Close()
        ' GP 9: a code the BNO list lacks is refused and leaves the referral's diagnosis empty.
        panel.SetControlValue("BNO", "I4890")
        Assert.Contains("BNO hiba: A beírt BNO szám hibás!", Dialogs.Messages)
        Assert.DoesNotContain("I4890", PlainText(doc.Rtf))
        ' GP 43: two referrals written on the sheet are stored as "Beutaló" under their institutions and listed on the sheet.
        For Each r In {("010000011", "I4800", "4"), ("010000028", "H2500", "2")}
            If doc Is Nothing Then
                PickTemplate("Beut")
                Press(sheet, "_BEUTBTN")
                doc = Application.OpenForms.OfType(Of RTFDocument)().Last()
            End If
            doc.GetReportPanel().SetComboValue("TOV_OK", r.Item3)
            doc.GetReportPanel().SetControlValue("KGY_KOD", r.Item1)
            doc.GetReportPanel().SetControlValue("BNO", r.Item2)
            SaveDocument(doc)
            doc.Close()
            doc = Nothing
        Next
        ' ORDER BY ID gives the save order, and Description holds the institution's department.
        Assert.Equal({"Kardiológia", "Szemészet"}, App.DBConn.RunSqlToList("SELECT Description FROM Dokumentumok WHERE DocType='Beutaló' ORDER BY ID"))
        Dim table = CType(sheet.FindPanel("TOVABBKULDESEK").GetControl("_TOVABBKULDESEK"), telroZo.Common.nedForms.Controls.nedTableView), list = table.TableControl
        Assert.Equal({"Dátum", "Továbbküldés oka", "Intézmény", "EESZT"}, list.Columns.Cast(Of ColumnHeader)().Select(Function(c) c.Text))
        ' Each row's reason and institution are joined with "|". The double space in the
        ' institution text is part of the expected value.
        Assert.Equal({"4 - Konzílium|Semmelweis Egyetem,  Kardiológia", "2 - Képalkotó diagnosztika|Semmelweis Egyetem,  Szemészet"},
                     list.Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(1).Text & "|" & i.SubItems(2).Text))
        ' GP 43: signed in to EESZT, the list's tool bar sends the referral saved before, with its document.
        Using s = StandIn(MintaMaria)
            SignIn(gp.MainMenu).Close()
            Turn(list)
            list.Items(0).Selected = True
            TableTool(table, "eBeutaló (újra)küldése")
            ' The row's Tag is a TovkuldesRec, and its ID must be the RefID of a BS submission.
            Dim first = CType(list.Items(0).Tag, telroZo.Nucleus.Common.DataModel.TovkuldesRec).ID.ToString()
            Assert.True(Dialogs.WaitFor(Function() s.Submissions.Any(Function(t) t.@Type = "BS" AndAlso t.@RefID = first)))
            Assert.Contains("Név: Minta Mária", PlainText(s.Submissions.Single(Function(t) t.@Type = "BS").Element("Record").Element("Document").@text))
        End Using
        sheet.Close()
        ' GP 43: the month's B300 report gives the referral sent by patient transport its line, the means' code (3) at its end.
        App.SzolgaltatoAdatok.Azonosito = "012345678"
        Dim folder = IO.Path.Combine(App.AppDataFolder, "Jelentesek")
        MonthsReport(gp.MainMenu, folder, "B300JEL", "B300TOLEV", "B300TOLHO")
        Dim lines = IO.File.ReadAllLines(IO.Directory.GetFiles(folder, "N3*").Single(), System.Text.Encoding.GetEncoding(852))
        ' The last 11 characters of each B_302 line are compared. Exactly one line is expected,
        ' and it begins with 010000011, the code of the first referral saved, the one with
        ' transport.
        Assert.Equal({"01000001130"}, lines.Where(Function(l) l.StartsWith("B_302")).Select(Function(l) l.Substring(l.Length - 11)))
        ' The last open RTFDocument is closed.
        Application.OpenForms.OfType(Of RTFDocument)().Last().Close()
    End Sub

    <Fact>
    Public Sub GP09_FiveYearStatus_AStatusFieldOffersTheValuesOfItsList()
        Dim gp As Global.Nucleus.NucleusGP = Nothing
        Begin(gp)
        PickTemplate("5EvesStat")
        Dialogs.Answer(DialogResult.OK)                               ' the patient search
        Click(gp.MainMenu, "Btn05")
        Dim doc = Application.OpenForms.OfType(Of RTFDocument)().Last()
        ' A right-click on the "Hallás:" field returns a menu whose items are these two values.
        Assert.Equal({"Eltérés, fül-orr-gégészeti vizsgálat javasolt", "Ép"}, RightClick(doc, "Hallás:").Items.Cast(Of String)())
        doc.Close()
    End Sub

    <Fact>
    Public Sub GP09_DorStatement_NamesTheDoctor()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Click(gp.MainMenu, "TDBtn2")
        Dim doc = Application.OpenForms.OfType(Of RTFDocument)().Last()
        Assert.Contains("Dr. Teszt Elek", doc.Rtf)
        ' The doctor's number also appears with the name, as "Dr. Teszt Elek (12345)" in the
        ' referral.
        Assert.Contains("12345", doc.Rtf)
        doc.Close()
    End Sub

End Class
