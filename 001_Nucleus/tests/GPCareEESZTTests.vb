' Drives the GP menu's EESZT jobs end to end and checks both what the forms list and what reaches
' EESZT. Each test resets Dialogs, starts the GP application with BeginGP and then opens an EESZT
' session with StandIn or SignedIn over the Entries rows (or rows of its own). That session lives
' in a Using block, so it ends with the test. Look-ups are read back through the QueryPanel answer
' lists that Rows flattens. Sends are checked by waiting on the session's Submissions for an
' element of the expected Type attribute (RS, BS, RT or DS). Forms that other forms open are
' driven by handlers queued with Dialogs.Answer before the Click that opens them.
Imports telroZo.Nucleus.EESZT

''' <summary>
''' GP's EESZT jobs behind the licence gate, against the EESZT stand-in: the doctor's sign-in and
''' the look-ups (eKatalógus/eHR documents, eBeutaló, group eRecept send), the NEAK social
''' declaration and contract search and the laboratory eBeutaló (GP jobs 19, 21 and 43).
''' </summary>
Public Class GPCareEESZTTests

    ''' <summary>What EESZT holds of the patient and the practice.</summary>
    Private Shared ReadOnly Entries As String() = {"EHR;111 111 110;EID=EHR-1;Cim=Zárójelentés", "EHR;111 111 110;EID=EHR-2;Cim=Ambuláns lap",
        "BEUTALO;111 111 110;EID=BEU-1;Szakma=Kardiológia", "BEUTALO;111 111 110;EID=BEU-2;Szakma=Szemészet",
        "NYILATKOZAT;111 111 110;EID=NY-1;Tipus=Szociális nyilatkozat", "SZERZODES;E12345;EID=SZ-1;Nev=Teszt Háziorvosi Praxis"}

    ''' <summary>The rows of the answer list of a look-up panel (its item's attribute values).</summary>
    Private Shared Function Rows(panel As QueryPanel) As List(Of String)
        ' Each item becomes one string of all its column texts joined by "|". For example, a row
        ' with the texts "EHR-1" and "Zárójelentés" gives "EHR-1|Zárójelentés", so the tests can
        ' match a value with Contains whatever column it sits in.
        Return panel.List.Items.Cast(Of ListViewItem)().Select(Function(i) String.Join("|", i.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(s) s.Text))).ToList()
    End Function

    <Fact>
    Public Sub GP21_EESZTLogin_TheDoctorSignsIn()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Using s = StandIn(MintaMaria, Entries)
            ' SignIn returns the window whose labels are searched; the doctor's name and seal
            ' number in the expected text must come from the MintaMaria session data, because
            ' Entries holds no doctor row.
            Assert.Contains("Bejelentkezve: Dr. Teszt Elek (12345)", Labels(SignIn(gp.MainMenu)))
        End Using
    End Sub

    <Fact>
    Public Sub GP21_EHRSearch_ListsThePatientsDocuments()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Using s = SignedIn(gp.MainMenu, MintaMaria, Entries)
            Click(gp.MainMenu, "EHRDLR")
            Dim f = CType(App.AppForms.EHRDldr, eHRComm)
            ' The eHR form holds more than one QueryPanel; the second one in control order is the
            ' document search, so a change in the form's layout order breaks this index.
            Dim panel = All(f).OfType(Of QueryPanel)().ElementAt(1)
            panel.Term = "111 111 110"
            ButtonOf(panel, "Keresés").PerformClick()
            ' Entries holds exactly two EHR rows for 111 111 110 (EHR-1 and EHR-2), so a count of
            ' 2 shows that the search returns all of them and nothing of the other types.
            Assert.Equal(2, Rows(panel).Count)
            Assert.Contains(Rows(panel), Function(r) r.Contains("Zárójelentés"))
            f.Close()
        End Using
    End Sub

    <Fact>
    Public Sub GP21_EBeutaloSearch_ListsThePatientsReferrals()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Using s = SignedIn(gp.MainMenu, MintaMaria, Entries)
            Click(gp.MainMenu, "EBEUT")
            Dim f = CType(App.AppForms.EBEUSrc, eBeutSearch)
            Dim panel = All(f).OfType(Of QueryPanel)().Single()
            panel.Term = "111 111 110"
            ButtonOf(panel, "Keresés").PerformClick()
            ' Entries holds two BEUTALO rows for this TAJ (Kardiológia and Szemészet), hence 2.
            Assert.Equal(2, Rows(panel).Count)
            Assert.Contains(Rows(panel), Function(r) r.Contains("Szemészet"))
            f.Close()
        End Using
    End Sub

    <Fact>
    Public Sub GP19_SocialDeclarationSearch_ListsDeclarationsAndContracts()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Using s = SignedIn(gp.MainMenu, MintaMaria, Entries)
            Dim found As New List(Of String)
            ' No Term is typed here, yet both the NYILATKOZAT row (keyed by the TAJ) and the
            ' SZERZODES row (keyed by E12345) are expected, so the search is checked without a
            ' patient filter. The rows are copied into found before the form closes, because the
            ' assertions run after Click returns.
            Dialogs.Answer(Sub(f)
                               Dim panel = All(f).OfType(Of QueryPanel)().Single()
                               ButtonOf(panel, "Keresés").PerformClick()
                               found.AddRange(Rows(panel))
                               f.Close()
                           End Sub)
            Click(gp.MainMenu, "Btn0606")
            Assert.Equal(2, found.Count)
            Assert.Contains(found, Function(r) r.Contains("Szociális nyilatkozat"))
            Assert.Contains(found, Function(r) r.Contains("Teszt Háziorvosi Praxis"))
        End Using
    End Sub

    <Fact>
    Public Sub GP21_GroupERecept_SendsTheTickedPrescriptions()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Dim root = NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110").ExtraID
        For Each d In {("200000011", "ALGOPYRIN 500 MG TABLETTA"), ("200000022", "BERODUAL INHALÁCIÓS OLDAT")}
            ' Each prescription needs a Data record, whose new ID comes back, and a Receptek row
            ' pointing at that ID under the patient's root; the group send lists the Receptek
            ' rows.
            Dim id = App.DBConn.RunSqlAddRecord("Recept", 1, d.Item1, root, 0, $"<Record GYOGYSZER_NEV=""{d.Item2}"" MENNYISEG=""1"" TTT=""{d.Item1}"" />")
            App.DBConn.RunSqlCmd($"INSERT INTO Receptek (RecordID, Root, Parent, Type, Status) VALUES ({id}, {root}, 0, 'T', 1)")
        Next
        Using s = SignedIn(gp.MainMenu, MintaMaria, Entries)
            Dim listed As New List(Of String)
            Dialogs.Answer(Sub(f)
                               Dim list = f.Controls.OfType(Of ListView)().Single()
                               listed.AddRange(list.Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(1).Text))
                               ' Only the second item (BERODUAL) is ticked, so the RS submission
                               ' checked below must hold that drug.
                               list.Items(1).Checked = True
                               ButtonOf(f, "Beküldés").PerformClick()
                               f.Close()
                           End Sub)
            Click(gp.MainMenu, "ERCSND")
            Assert.Equal({"ALGOPYRIN 500 MG TABLETTA", "BERODUAL INHALÁCIÓS OLDAT"}, listed)
            ' The submission is polled with WaitFor instead of being read right after the click.
            ' Single on the next line then also proves that exactly one RS went out.
            Assert.True(Dialogs.WaitFor(Function() s.Submissions.Any(Function(x) x.@Type = "RS")))
            Dim sent = s.Submissions.Single(Function(x) x.@Type = "RS")
            Assert.Contains("BERODUAL INHALÁCIÓS OLDAT", sent.ToString())
            Assert.Contains("111 111 110", sent.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub GP43_LabReferral_TheSavedReferralReachesEESZTAsAnEBeutalo()
        Dialogs.Reset()
        Dim gp = BeginGP()
        ' The card is closed at once; SheetFor later opens the visit sheet from the main menu.
        NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110").Close()
        Using s = SignedIn(gp.MainMenu, MintaMaria, Entries)
            Dim sheet = SheetFor(gp, "Btn03")
            Press(sheet, "BtnSave")
            PickTemplate("LBeut")
            Press(sheet, "UjIrat")
            Dim doc = Application.OpenForms.OfType(Of RTFDocument)().Last()
            ' The tests of a laboratory template go under the requested tests.
            Box(doc).Select(Box(doc).Text.IndexOf("Kért vizsgálatok:") + 18, 0)
            doc.MainMenuStrip.Items.OfType(Of ToolStripMenuItem)().Single(Function(m) m.Text = "Vizsgálatkérő sablonok").DropDownItems(0).PerformClick()
            SaveDocument(doc)
            Assert.True(Dialogs.WaitFor(Function() s.Submissions.Any(Function(x) x.@Type = "BS")))
            Dim sent = s.Submissions.Single(Function(x) x.@Type = "BS").Element("Record")
            ' Both the TAJ attribute of the Record and the Nev of its single Beteg element are
            ' compared in one array assert.
            Assert.Equal({"111 111 110", "Minta Mária"}, {sent.@TAJ, sent.Descendants("Beteg").Single().@Nev})
            Assert.Contains("kreatinin, GOT", sent.Element("Document").ToString())
            doc.Close()
            sheet.Close()
        End Using
    End Sub

    <Fact>
    Public Sub GP16_RapidTest_IsRecordedAndSentToEESZT()
        Dialogs.Reset()
        Dim gp = BeginGP()
        NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110").Close()
        Using s = SignedIn(gp.MainMenu, MintaMaria, Entries)
            Dialogs.Answer(Sub(f)
                               All(f).OfType(Of QueryPanel)().Single().Term = "111 111 110"
                               f.Controls.OfType(Of FlowLayoutPanel)().Single().Controls.OfType(Of ComboBox)().Single().SelectedItem = "Pozitív"
                               ' The button click and the Close are posted with BeginInvoke, so
                               ' they run on the form's thread after this handler has set the TAJ
                               ' and the "Pozitív" result.
                               f.BeginInvoke(Sub()
                                                 ButtonOf(f, "Gyorsteszt rögzítése").PerformClick()
                                                 f.Close()
                                             End Sub)
                           End Sub)
            Click(gp.MainMenu, "Btn0311")
            Assert.True(Dialogs.WaitFor(Function() s.Submissions.Any(Function(x) x.@Type = "RT")))
            Dim sent = s.Submissions.Single(Function(x) x.@Type = "RT").ToString()
            Assert.Contains("Pozitív", sent)
            Assert.Contains("111 111 110", sent)
        End Using
    End Sub

    <Fact>
    Public Sub GP16_TestResultsSearch_ListsThePatientsResults()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Using s = SignedIn(gp.MainMenu, MintaMaria, "COVID;111 111 110;EID=C-1;Tipus=PCR;Eredmeny=Negatív", "COVID;111 111 110;EID=C-2;Tipus=Antigén;Eredmeny=Pozitív")
            Dim found As New List(Of String)
            Dialogs.Answer(Sub(f)
                               Dim panel = All(f).OfType(Of QueryPanel)().Single()
                               panel.Term = "111 111 110"
                               ButtonOf(panel, "Keresés").PerformClick()
                               found.AddRange(Rows(panel))
                               f.Close()
                           End Sub)
            Click(gp.MainMenu, "Btn0399")
            Assert.Equal(2, found.Count)
            Assert.Contains(found, Function(r) r.Contains("Antigén") AndAlso r.Contains("Pozitív"))
        End Using
    End Sub

    <Fact>
    Public Sub GP17_EDocumentManager_ListsAndSendsTheSchoolCertificatesOneAfterTheOther()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Dim root = NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110").ExtraID
        ' The newest open nedForm is closed before the template loop begins.
        Application.OpenForms.OfType(Of telroZo.Common.nedForms.nedForm)().Last().Close()
        ' Two school certificates written from the template list (Btn05) and saved under the titles the user gives them.
        For Each title In {"Iskolai igazolás (szeptember)", "Iskolai igazolás (október)"}
            PickTemplate("Iga")
            ' Two answers are queued for each certificate: the template pick above and the OK of
            ' the patient search that Btn05 opens.
            Dialogs.Answer(DialogResult.OK)                           ' the patient search
            Click(gp.MainMenu, "Btn05")
            Dim doc = Application.OpenForms.OfType(Of RTFDocument)().Last()
            ' PlainText strips the RTF, so the patient's name is matched in the text that the
            ' template filled in.
            Assert.Contains("Igazolom, hogy Minta Mária (születési id", PlainText(doc.Rtf))
            doc.DocumentTitle = title
            SaveDocument(doc)
            doc.Close()
        Next
        ' Each is one document, the PDF made of it for EESZT its stored file.
        Assert.Equal({2L, 2L}, App.DBConn.DBClient.RunSqlToRow($"SELECT COUNT(*), COUNT(ArchiveFile) FROM Dokumentumok WHERE Root={root}").Select(Function(v) CLng(v)))
        Using s = SignedIn(gp.MainMenu, MintaMaria, Entries)
            Click(gp.MainMenu, "Btn0501")
            Dim manager = CType(App.AppForms.EDocuments, TreeNaplo)
            Assert.Equal(2, manager.Tree.Items.Count)
            ' Column 5 is the send status; before any send, both rows must read "Nincs beküldve".
            Assert.All(manager.Tree.Items.Cast(Of ListViewItem)(), Sub(i) Assert.Equal("Nincs beküldve", i.SubItems(5).Text))
            ' The two sent one after the other: after each the window works again and shows it sent.
            For Each n In {1, 2}
                ' Each round selects the first row still marked unsent, so the second round picks
                ' the other certificate.
                manager.Tree.Items.Cast(Of ListViewItem)().First(Function(i) i.SubItems(5).Text = "Nincs beküldve").Selected = True
                ' The Yes answers the confirmation that the send button is expected to ask.
                Dialogs.Answer(DialogResult.Yes)
                ButtonOf(manager, "Dokumentum beküldése").PerformClick()
                ' The wait needs both manager.Enabled and a count of "Beküldve" rows equal to n (1
                ' after the first round, 2 after the second), so the next round starts only once
                ' the window works again.
                Assert.True(Dialogs.WaitFor(Function() manager.Enabled AndAlso manager.Tree.Items.Cast(Of ListViewItem)().Count(Function(i) i.SubItems(5).Text = "Beküldve") = n))
            Next
            ' Two DS submissions whose text holds "Iskolai igazolás" prove that each certificate
            ' was sent once.
            Assert.Equal(2, s.Submissions.Where(Function(x) x.@Type = "DS" AndAlso x.ToString().Contains("Iskolai igazolás")).Count())
            manager.Close()
        End Using
    End Sub

End Class
