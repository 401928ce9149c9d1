' Drives the main menu's Btn05 document job for several templates. Each test queues an answer for
' the template list through Template, then one for the patient search through Choose, and only
' then clicks Btn05. It then checks what the job leaves: the open document, the printed output or
' the stored rows. Each test starts with Dialogs.Reset and closes every window from the main menu
' in Finally, so queued answers and open forms do not carry over into the next test.
Imports telroZo.Common.nedReports

''' <summary>
''' MD's document jobs behind the licence gate (Iratok / Új irat, Btn05): a document from a
''' template, the envelope, the drug export certificate and the complex-screening opinion, each
''' chosen in the template list and written for a patient chosen in the search.
''' </summary>
Public Class MDCareDocumentTests

    ''' <summary>Answers the template list: the template of that title, or the extra button of that text.</summary>
    Friend Shared Sub Template(title As String)
        ' Single needs exactly one ListView on the form, and the title must equal an item's text
        ' exactly. When no item matches, the same title is pressed as a button caption, so one
        ' helper serves both list entries and extra buttons.
        Dialogs.Answer(Sub(f)
                           Dim list = All(f).OfType(Of ListView)().Single()
                           Dim item = list.Items.Cast(Of ListViewItem)().FirstOrDefault(Function(i) i.Text = title)
                           If item Is Nothing Then
                               PressCaption(f, title)
                           Else
                               ' The item is selected before Kiválaszt is pressed. If two items
                               ' share the title, FirstOrDefault takes the first of them.
                               item.Selected = True
                               PressCaption(f, "Kiválaszt")
                           End If
                       End Sub)
    End Sub

    <Fact>
    Public Sub MD10_DocumentFromTemplate_IsFilledForThePatientAndStored()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            ' Patient returns the patient's root ID, which the query below uses to find the stored
            ' document row.
            Dim root = Patient("Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
            Template("Igazolas")
            Choose("Minta")
            ' The click consumes the template and patient answers queued above. Single then
            ' requires that the new document is the only RTFDocument in the form manager.
            Click(md.MainMenu, "Btn05")
            Dim doc = App.FormMgr.Forms.OfType(Of RTFDocument)().Single()
            Dim text = Box(doc).Text
            Assert.Contains("Név: Minta Mária", text)
            Assert.Contains("TAJ szám: 111 111 110", text)
            Assert.Contains("Dr. Teszt Elek (12345)", text)
            ' _save is a private field reached through Field. Clicking it writes the document to
            ' Dokumentumok under the patient's root.
            CType(Field(doc, "_save"), ToolStripButton).PerformClick()
            ' ReportName is rtf_ followed by the template title, so Igazolas gives rtf_Igazolas.
            ' ReportRecordID points at the data record whose XML holds the filled text, which is
            ' why the name is searched for there.
            Dim stored = App.DBConn.RunSqlToRow($"SELECT ReportName, ReportRecordID FROM Dokumentumok WHERE Root={root}")
            Assert.Equal("rtf_Igazolas", stored(0))
            Assert.Contains("Minta M", App.DBConn.GetDataXML($"ID={stored(1)}"))
            ' The medical-aid proposal's BNO finder finds the names by an accented word typed in lower case.
            Template("gysejav")
            Choose("Minta")
            Click(md.MainMenu, "Btn05")
            ' The first document is still open, so the new one is picked out by its DocName rather
            ' than by Single alone.
            Dim aid = App.FormMgr.Forms.OfType(Of RTFDocument)().Single(Function(d) d.DocName = "rtf_gysejav")
            ' RightClick on the Diagnózis: field yields the BNO finder's ListView. Its search box
            ' is the only TextBox in the same parent.
            Dim bnos = RightClick(Of ListView)(aid, "Diagnózis:")
            bnos.Parent.Controls.OfType(Of TextBox)().Single().Text = "épisode maniaque"
            ' Assert.Equal compares the whole sequence, so one extra match fails the test just as
            ' a missing one would.
            Assert.Equal({"F3090"}, bnos.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text))
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD11_Envelope_TakesThePracticeAsSenderAndRefusesAnEmptyAddresseeAndIsWrittenFromTheSheet()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            ' Filled inside the answer below and read only after Click returns.
            Dim sender As String = Nothing
            Template("Boríték nyomtatás")
            ' BeginInvoke runs these steps after the envelope window is up and outside the
            ' answer's own call. That way the warning raised by the first print can itself be
            ' answered and recorded in Dialogs.Messages.
            Dialogs.Answer(Sub(f) f.BeginInvoke(Sub()
                                                    ' The second TextBox holds the sender and the first
                                                    ' holds the addressee. The sender is read before
                                                    ' anything is printed, so the value checked is what
                                                    ' the window was opened with.
                                                    sender = All(f).OfType(Of TextBox)().ElementAt(1).Text
                                                    ' This first print has an empty addressee and must
                                                    ' be refused with the message asserted below.
                                                    PressCaption(f, "Nyomtatás")
                                                    All(f).OfType(Of TextBox)().First().Text = "Minta Mária" & vbCrLf & "1011 Budapest, Fő utca 2."
                                                    PressCaption(f, "Nyomtatás")
                                                    f.Close()
                                                End Sub))
            ' since is taken just before the click, so PrintedPdf and PrintedWords look only at
            ' output produced after it.
            Dim since = Date.Now
            Click(md.MainMenu, "Btn05")
            Assert.Equal("Teszt Háziorvosi Praxis" & vbCrLf & "Fő utca 1." & vbCrLf & "1011 Budapest", sender)
            Assert.Contains(Dialogs.Messages, Function(m) m.Contains("Adja meg a címzettet!"))
            PrintedPdf(since, "Minta Mária 1011 Budapest, Fő utca 2.", "Teszt Háziorvosi Praxis")
            ' The addressee stands in the middle of the envelope (LC/6, 162 mm wide: 81 mm, 230 points from its left edge).
            Assert.InRange(PrintedWords(since, "Minta Mária").First(Function(w) w.Text = "Minta").Left, 225, 235)
            ' From the exam sheet's and the CT/MR card's print button: the envelope to the card's patient, her address from her card.
            Register(md, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110", "6720", "Szeged", "Kossuth utca 3.")
            ' Each pair is a menu button and the card type it opens. Both cards must offer the
            ' same envelope, addressed from the registered card.
            For Each c In {("Btn0301", "VizsgalatiLap"), ("Btn0302", "CTMR")}
                Dim sheet = CardFor(md, c.Item1, c.Item2)
                Dim addressee As String = Nothing
                Dialogs.Answer(Sub(f) f.BeginInvoke(Sub()
                                                        ' The addressee is read as the window opens, before
                                                        ' printing, which proves it was prefilled from the
                                                        ' card.
                                                        addressee = All(f).OfType(Of TextBox)().First().Text
                                                        PressCaption(f, "Nyomtatás")
                                                        f.Close()
                                                    End Sub))
                since = Date.Now
                Press(sheet, "_INV")
                ' The envelope entry is reached through the context menu of the _INV button, after
                ' Press on that same button. Its text must match exactly one item.
                CType(sheet.Controls.Find("_INV", True).Single(), Button).ContextMenuStrip.Items.Cast(Of ToolStripItem)().Single(Function(i) i.Text = "Boríték nyomtatás").PerformClick()
                ' The addressee has three lines: the name, the street, then the postcode and town.
                Assert.Equal("Minta Mária" & vbCrLf & "Kossuth utca 3." & vbCrLf & "6720 Szeged", addressee)
                PrintedPdf(since, "Minta Mária Kossuth utca 3. 6720 Szeged", "Teszt Háziorvosi Praxis")
            Next
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD12_DrugExportCertificate_IsWrittenForThePatientsChosenDrug()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            TakeOverUpdates("Nucleus.MD.update.xml")                  ' the drug database the update site ships
            Dim root As Long
            ' NewCard opens a new exam sheet and returns its patient's root through the ByRef
            ' argument. Saving the sheet first gives the prescribed drugs a stored sheet to belong
            ' to.
            Dim sheet = NewCard(md, "Btn0301", "VizsgalatiLap", root)
            Press(sheet, "BtnSave")
            ' Two permanent drugs of the shipped drug database, prescribed on the sheet.
            For Each gy In {"TRITACE 5 MG TABLETTA", "NO-SPA 40 MG TABLETTA"}
                ' Each drug's code is read by its exact name from the table the update loaded.
                Dim ttt = CStr(App.DBConn.RunScalarQry($"SELECT OEP_TTT FROM GYOGYSZ WHERE OEP_NEV='{gy}'"))
                ' The answer fills the drug dialog's controls by name and is queued before _UJALL,
                ' which opens that dialog. ttt and gy are declared per iteration, so each answer
                ' sees its own drug.
                Dialogs.Answer(Sub(f)
                                   For Each v In {("TTT", ttt), ("GYOGYSZER_NEV", gy), ("MENNYISEG", "1"), ("DOZIS", "2x1")}
                                       f.Controls(v.Item1).Text = v.Item2
                                   Next
                                   PressCaption(f, "Mentés")
                               End Sub)
                Press(sheet, "_UJALL")
            Next
            sheet.Close()
            Template("Gyógyszer kiviteli igazolás")
            Choose("Minta")
            ' The certificate's panel dialog gets a number, and every drug in GYLIST is checked.
            ' Both drugs are therefore on the certificate, which gives the two pages found later.
            Dialogs.Answer(Sub(f)
                               Dim p = CType(f, PanelDialog).GetDialogPanel()
                               p.SetControlValue("IGSZAM", "IG-2024/7")
                               For Each i As ListViewItem In CType(p.GetControl("GYLIST"), ListView).Items
                                   i.Checked = True
                               Next
                               PressCaption(f, "OK")
                           End Sub)
            Click(md.MainMenu, "Btn05")
            ' The certificate is a report form, not an RTFDocument, so it is found by its
            ' ReportName.
            Dim report = App.FormMgr.Forms.OfType(Of nedReportForm)().Single(Function(r) r.ReportName = "GyKivIg")
            Dim text = report.GetReportElement("TEXT").Text
            ' The header fields are separated by double spaces, and the expected text must keep
            ' them.
            Assert.Contains("Név: Minta Mária  Születési idő: 1950.01.01  TAJ szám: 111 111 110", text)
            Assert.Contains("Igazolás száma: IG-2024/7", text)
            Assert.Contains("Adagolás: 2x1", text)
            ' Saved and reopened from the master card's documents: a page a drug, the second's labels with their letters.
            SaveDocument(report)
            report.Close()
            Dim master = CardFor(md, "Btn02", "Torzskarton")
            ' The patient has just this one saved document, so the first row of the master card's
            ' document table is the certificate that _DOKOPEN reopens.
            CType(master.FindPanel("DOKUMENTUMOK").GetControl("_DOKUMENTUMOK"), Controls.nedTableView).TableControl.Items(0).Selected = True
            Press(master, "_DOKOPEN")
            ' Each RichTextBox of the reopened report is one page, and their texts are collected
            ' in control order.
            Dim pages = All(App.FormMgr.Forms.OfType(Of nedReportForm)().Single(Function(r) r.ReportName = "GyKivIg")).OfType(Of RichTextBox)().Select(Function(b) b.Text).ToList()
            Assert.Equal(2, pages.Count)
            Assert.Contains("Név: Minta Mária  Születési idő: 1950.01.01", pages(1))
            ' Each page's drug name is the second piece of the split, between "Gyógyszer: " and
            ' the two spaces before Forma. Sorting puts NO-SPA before TRITACE, so page order is
            ' not checked.
            Assert.Equal({"NO-SPA 40 MG TABLETTA", "TRITACE 5 MG TABLETTA"}, pages.Select(Function(t) t.Split({"Gyógyszer: ", "  Forma"}, StringSplitOptions.None)(1)).OrderBy(Function(t) t))
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD13_BlankPrescription_IsPrintedWithThePatientsHeader()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Patient("Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
            Template("Bianko recept a beteg adataival")
            Choose("Minta")
            ' Set only if the window met during the job is a PrintQty dialog. Setting OK lets the
            ' print go on.
            Dim asked = False
            Dialogs.Answer(Sub(f)
                               asked = TypeOf f Is PrintQty
                               f.DialogResult = DialogResult.OK
                           End Sub)
            Dim since = Date.Now
            Click(md.MainMenu, "Btn05")
            Assert.True(asked)
            PrintedPdf(since, "Név: Minta Mária TAJ: 111 111 110")
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD14_ComplexScreeningOpinion_SumsUpTheScreeningVisits()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Dim root = Patient("Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
            ' Two screening visits of the last days, as the exam sheet stores them.
            For Each v In {("101", "Vérnyomás rendben", "Eltérés nem látható"), ("102", "EKG eltérés nélkül", "Epekő, szűkület nincs")}
                ' The sheet's key is today's date as six digits followed by 101 or 102. The
                ' opinion's check boxes show the same key below.
                Dim sheet = App.DBConn.RunSqlAddRecord("VizsgalatiLap", 1, Today.ToString("yyMMdd") & v.Item1, root, 0, "<Record ORVKOD=""12345"" ELL_TIP=""Szűrővizsgálat"" _ELL_TIP=""5"" />")
                ' The Kartonok row dates the sheet today and links it to the patient's root.
                App.DBConn.RunSqlCmd($"INSERT INTO Kartonok (RecordID, Root, Type, DateOpen, ExtraID) VALUES ({sheet}, {root}, 'VizsgalatiLap', '{Today:yyyyMMdd}', 0)")
                Using rtb As New Controls.nedFormattedTextBox      ' the sheet's memo field
                    ' Setting Text and then reading Rtf gives the RTF form of the plain text. Each
                    ' record stores that RTF and also the plain text in the attribute with the
                    ' leading underscore.
                    rtb.Text = v.Item2
                    App.DBConn.RunSqlAddRecord("Vizsgalat", 1, "", sheet, sheet, New XElement("Record", New XAttribute("VIZSGALATOK", rtb.Rtf), New XAttribute("_VIZSGALATOK", v.Item2)).ToString())
                    rtb.Text = v.Item3
                    App.DBConn.RunSqlAddRecord("Diagnozis", 1, "", sheet, sheet, New XElement("Record", New XAttribute("ORVOSIVELEMENY", rtb.Rtf), New XAttribute("_ORVOSIVELEMENY", v.Item3)).ToString())
                End Using
            Next
            Template("Komplex szűrés")
            Choose("Minta")
            Dim listed As String() = Nothing
            Dialogs.Answer(Sub(f)
                               ' Check boxes are collected in the order All yields them, and that
                               ' order is compared as a whole, so the two visits must come in
                               ' ascending key order.
                               Dim boxes = All(f).OfType(Of CheckBox)().ToList()
                               listed = boxes.Select(Function(b) b.Text).ToArray()
                               boxes.ForEach(Sub(b) b.Checked = True)
                               f.DialogResult = DialogResult.OK
                           End Sub)
            Click(md.MainMenu, "Btn05")
            Assert.Equal({Today.ToString("yyMMdd") & "101 - Dr. Teszt Elek", Today.ToString("yyMMdd") & "102 - Dr. Teszt Elek"}, listed)
            ' This document is looked up through Application.OpenForms rather than the form
            ' manager.
            Dim doc = Application.OpenForms.OfType(Of RTFDocument)().Single()
            Dim text = Box(doc).Text
            Assert.Contains("Szűrőprogrami összefoglaló szakvélemény", text)
            Assert.Contains("Minta Mária", text)
            For Each t In {"Vérnyomás rendben", "Eltérés nem látható", "EKG eltérés nélkül", "Epekő, szűkület nincs"}
                ' Ordinal comparison makes the accented words match character for character.
                Assert.Contains(t, text, StringComparison.Ordinal)
            Next
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

End Class
