' Drives the on-call front-end's EESZT jobs through its windows, as a user would. Each test starts
' a session with Sheets.Begin, opens the EESZT service with StandIn or SignedIn (given the sheet's
' patient and any records it should hold), then presses buttons and menu items. A window that
' waits for an answer is handled by a callback set with Dialogs.Answer before the press that opens
' it. A result that does not show at once is awaited with Dialogs.WaitFor until a submission of
' the expected Type attribute appears in s.Submissions. The Using block keeps the service open
' until every check and window of the test is done.
Imports Nucleus
Imports telroZo.Nucleus.EESZT
Imports Sheets = NucleusGP.Tests.UGYSheetTests

''' <summary>
''' The on-call jobs that talk to EESZT (UGY 7, 10, 11, 12, 17), against the EESZT stand-in.
''' </summary>
Public Class UGYEESZTTests

    ''' <summary>The item of a table's EESZT menu (its tool bar, built when the user turns to the table's page).</summary>
    Private Shared Function MenuItem(table As telroZo.Common.nedForms.Controls.nedTableView, text As String) As ToolStripItem
        ' Flattens the drop-down items of every drop-down button on the table's tool strip and
        ' picks the one with that exact text; Single throws on none or on two, so a renamed or
        ' duplicated menu entry fails the test here.
        Return CType(table.ToolsAncor, ToolStrip).Items.OfType(Of ToolStripDropDownButton)().SelectMany(Function(b) b.DropDownItems.Cast(Of ToolStripItem)()).Single(Function(i) i.Text = text)
    End Function

    <Fact>
    Public Sub UGY10_EESZTLogin_TheOnCallDoctorSignsInAndLooksUpThePatientsDispensings()
        Dim ugy = Sheets.Begin()
        ' Both records carry the sheet patient's identifier, which is why the lookup below must
        ' list exactly two items.
        Using s = StandIn(MintaMaria, "RECEPT;111 111 110;EID=R-1;Nev=Aspirin", "RECEPT;111 111 110;EID=R-2;Nev=Cataflam")
            ' SignIn returns the window whose label texts Labels collects; the signed-in doctor
            ' must be named there.
            Assert.Contains("Bejelentkezve: Dr. Teszt Elek (O12345)", Labels(SignIn(ugy.MainMenu)))
            ' The drugs table's EESZT menu looks up the sheet's patient's prescriptions of other providers.
            Dim f = Sheets.SavedSheet(ugy)
            Dim table = CType(f.FindPanel("GYOGYSZERELES").GetControl("_AKT_GYOGYSZ"), telroZo.Common.nedForms.Controls.nedTableView)
            ' Without turning to the drugs page first, MenuItem would find no tool bar items and
            ' Single would throw.
            Turn(table)
            MenuItem(table, "Egyéb szolgáltatók által felírt gyógyszerek").PerformClick()
            ' The panel is taken by position, the third QueryPanel in the window's control tree,
            ' so adding or reordering panels in that window changes which one is checked.
            Dim panel = All(CType(App.AppForms.EHRDldr, Form)).OfType(Of QueryPanel)().ElementAt(2)
            Assert.Equal("111 111 110", panel.Term)
            Assert.Equal(2, panel.List.Items.Count)
            ' The window is closed inside the Using block, while the service is still open.
            CType(App.AppForms.EHRDldr, Form).Close()
        End Using
    End Sub

    <Fact>
    Public Sub UGY10_EESZTQueue_TheSheetsReferralListResendsAReferralSavedBeforeSigningIn()
        Dim ugy = Sheets.Begin()
        Using s = StandIn(MintaMaria)                                 ' signed in to only once two referrals are saved
            Dim f = Sheets.SavedSheet(ugy)
            ' Two referrals are written before any sign-in, so neither of them can be sent at save
            ' time.
            For Each complaint In {"Mellkasi fájdalom.", "Bal térd duzzanata."}
                ' The answer is set before the press, so the template chooser that _UJIRAT opens
                ' picks the referral template.
                Dialogs.Answer(Sub(w) Sheets.ChooseTemplate(w, "Beutalo"))
                Press(f, "_UJIRAT")
                ' Single holds because each round closes its report window, so only one is open
                ' when the second referral starts.
                Dim rep = Application.OpenForms.OfType(Of telroZo.Common.nedReports.nedReportForm)().Single()
                CType(rep.GetReportElement("SZOVEG"), RichTextBox).AppendText(complaint)
                rep.GetReportPanel().SetControlValue("TOV_OK", "Szakrendelés")
                SaveDocument(rep)
                rep.Close()
            Next
            ' Signing in only now leaves the saved referrals to be sent from the list.
            SignIn(ugy.MainMenu).Close()
            ' The referral list's EESZT menu sends the selected one, with its document.
            Dim table = CType(f.FindPanel("TOVABBKULDESEK").GetControl("_TOVABBKULDESEK"), telroZo.Common.nedForms.Controls.nedTableView)
            Turn(table)
            ' The second row is selected, and the checks below expect it to be the second referral
            ' saved: its text is the RefID sent and its document holds the second complaint.
            table.TableControl.Items(1).Selected = True
            TableTool(table, "eBeutaló (újra)küldése")
            ' The submission is awaited, not read at once; Single afterwards also fails if the
            ' referral went out twice.
            Assert.True(Dialogs.WaitFor(Function() s.Submissions.Any(Function(x) x.@Type = "BS")))
            Dim sent = s.Submissions.Single(Function(x) x.@Type = "BS")
            Assert.Equal(table.TableControl.Items(1).Text, sent.@RefID)
            Assert.Contains("Bal térd duzzanata.", sent.Element("Record").Element("Document").@SZOVEG)
        End Using
    End Sub

    <Fact>
    Public Sub UGY07_ERecept_ThePrescriptionIsSentToEESZT()
        Dim ugy = Sheets.Begin()
        Using s = StandIn(MintaMaria)
            SignIn(ugy.MainMenu)
            ' The drug is registered under that code first, so Prescribe can put it on the sheet
            ' by its code.
            Sheets.Drug("123456789", "Algopyrin 500 mg tabletta")
            Dim f = Sheets.SavedSheet(ugy)
            Sheets.Prescribe(f, "123456789")
            Press(f, "_EESZTSEND")
            ' The sent record must name both the drug and the patient's TAJ.
            Assert.True(Dialogs.WaitFor(Function() s.Submissions.Any(Function(x) x.@Type = "RS")))
            Dim sent = s.Submissions.Single(Function(x) x.@Type = "RS")
            Assert.Contains("Algopyrin 500 mg tabletta", sent.ToString())
            Assert.Contains("111 111 110", sent.ToString())

            ' The drugs table's EESZT menu revokes it: the user checks it and confirms.
            Assert.True(Dialogs.WaitFor(Function() CInt(App.DBConn.RunScalarQry("SELECT COUNT(*) FROM EESZTTasks WHERE TaskType='RS' AND Status=1")) = 1))
            ' The prescription's own ID is read here so the revoke can be matched to it.
            Dim rcp = CLng(App.DBConn.RunScalarQry($"SELECT ID FROM Receptek WHERE Parent={f.RecID}"))
            ' Two answers, in the order the windows open: the revoke list, where the first
            ' prescription is checked before Visszavonás is pressed and the window closed, then
            ' Yes on the confirmation.
            Dialogs.Answer(Sub(w)
                               w.Controls.OfType(Of ListView)().Single().Items(0).Checked = True
                               Later(w, Sub() PressCaption(w, "Visszavonás"), Sub() w.Close())
                           End Sub)
            Dialogs.Answer(DialogResult.Yes)
            MenuItem(CType(f.FindPanel("GYOGYSZERELES").GetControl("_AKT_GYOGYSZ"), telroZo.Common.nedForms.Controls.nedTableView), "eRecept visszavonása").PerformClick()
            Assert.True(Dialogs.WaitFor(Function() s.Submissions.Any(Function(x) x.@Type = "RR")))
            ' The revoke must name the prescription just sent, not another one.
            Assert.Equal(rcp, CLng(s.Submissions.Single(Function(x) x.@Type = "RR").@ID))
        End Using
    End Sub

    <Fact>
    Public Sub UGY11_CovidTests_RapidTestIsRecordedAndSentToEESZT()
        Dim ugy = Sheets.Begin()
        Using s = StandIn(MintaMaria)
            SignIn(ugy.MainMenu)
            ' A saved sheet is needed so the patient exists before the rapid test is recorded.
            Sheets.SavedSheet(ugy).Close()
            Dialogs.Answer(Sub(w)
                               w.Controls.OfType(Of QueryPanel)().Single().Term = "111 111 110"
                               Dim result = w.Controls.OfType(Of FlowLayoutPanel)().Single().Controls.OfType(Of ComboBox)().Single()
                               result.SelectedItem = "Pozitív"
                               Dim save = ButtonOf(w, "Gyorsteszt rögzítése")
                               ' The click and the close are posted to the window's message loop,
                               ' so they run after this handler returns and the window is fully
                               ' shown.
                               w.BeginInvoke(New Action(Sub()
                                                            save.PerformClick()
                                                            w.Close()
                                                        End Sub))
                           End Sub)
            Click(ugy.MainMenu, "Btn0311")
            ' Messages are joined only so the failure text shows all of them.
            Assert.Contains("A gyorsteszt eredménye rögzítve, beküldése elindult.", String.Join("|", Dialogs.Messages))
            Assert.True(Dialogs.WaitFor(Function() s.Submissions.Any(Function(x) x.@Type = "RT")))
            Dim sent = s.Submissions.Single(Function(x) x.@Type = "RT").ToString()
            Assert.Contains("Pozitív", sent)
            Assert.Contains("111 111 110", sent)
            ' GP, started on the same database, names the on-call patient in its rapid-test window.
            App.FrontEnd = NucleusApplication.FE.GP
            Dim gp As New Global.Nucleus.NucleusGP
            ShowMenu(gp.MainMenu, Handler(gp, "CallBack"))
            Click(gp.MainMenu, "Btn0309")
            Dim listed = CType(App.AppForms.Indikatorok, Form).Controls.OfType(Of ListView)().Single().Items(0)
            ' Columns 1 to 3 of the first row: name, TAJ and result.
            Assert.Equal({"Minta Mária", "111 111 110", "Pozitív"}, {listed.SubItems(1).Text, listed.SubItems(2).Text, listed.SubItems(3).Text})
            CType(App.AppForms.Indikatorok, Form).Close()
        End Using
    End Sub

    <Fact>
    Public Sub UGY12_InfectiousDiseaseReport_IsSentToEESZTAtOnce()
        Dim ugy = Sheets.Begin()
        Using s = SignedIn(ugy.MainMenu, MintaMaria)
            Sheets.SavedSheet(ugy).Close()
            Dim listed As String() = Nothing
            Dialogs.Answer(Sub(w)
                               Dim bno = w.Controls.OfType(Of FlowLayoutPanel)().SelectMany(Function(p) p.Controls.OfType(Of TextBox)()).Single()
                               ' The first send below must be refused with the BNO message checked
                               ' further down. The code is then changed and the report sent again.
                               bno.Text = "A0860"                         ' a code the shipped BNO list does not hold
                               w.BeginInvoke(New Action(Sub()
                                                            PressCaption(w, "Új bejelentés")
                                                            PressCaption(w, "Beküldés")
                                                            bno.Text = "A0800"
                                                            PressCaption(w, "Beküldés")
                                                            w.Close()
                                                        End Sub))
                               End Sub)
            ' The patient finder opened by "Új bejelentés".
            Dialogs.Answer(Sub(w)
                               w.Controls.OfType(Of TextBox)().Single().Text = "minta"
                               w.DialogResult = DialogResult.OK
                           End Sub)
            ' The click returns once both answer callbacks have run and the report window has
            ' closed.
            Click(ugy.MainMenu, "Btn0105")
            Assert.Contains(Dialogs.Messages, Function(m) m.EndsWith("Adja meg a fertőző betegség érvényes BNO kódját!"))
            ' "Beküldés" sends the report with its structured document; the window opened again shows it sent, with its EESZT ID.
            Assert.True(Dialogs.WaitFor(Function() s.Submissions.Any(Function(x) x.@Type = "SZ") AndAlso EESZTService.AllTasksFinished()))
            Assert.Contains("A0800", s.Submissions.Single(Function(x) x.@Type = "SZ").ToString())
            Dim xid As Long
            ' The reopened window's first row is read: its sub-item texts and the record ID kept
            ' in its Tag.
            Dialogs.Answer(Sub(w)
                               Dim it = w.Controls.OfType(Of ListView)().Single().Items(0)
                               listed = it.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(i) i.Text).ToArray()
                               xid = CLng(it.Tag)
                               w.Close()
                           End Sub)
            Click(ugy.MainMenu, "Btn0105")
            ' Skip(1) drops the first column; the rest expect the patient, the BNO code, the stamp
            ' number and the sent status.
            Assert.Equal({"Minta Mária", "111 111 110", "A0800", "12345", "Beküldve"}, listed.Skip(1))
            ' The EESZT ID stored for the report starts with its type, SZ.
            Assert.StartsWith("SZ-", EESZTService.EESZTGetEID("SZ", xid))
        End Using
    End Sub

    <Fact>
    Public Sub UGY17_NeakSearch_ContractsAreListed()
        Dim ugy = Sheets.Begin()
        ' Two contracts whose identifiers differ in the last digit only.
        Using s = StandIn(MintaMaria, "SZERZODES;E12345;Nev=Teszt Háziorvosi Praxis;Tipus=Ügyelet", "SZERZODES;E12346;Nev=Szomszéd Praxis;Tipus=Háziorvos")
            SignIn(ugy.MainMenu)
            Dim found As String() = Nothing
            Dialogs.Answer(Sub(w)
                               Dim p = w.Controls.OfType(Of QueryPanel)().Single()
                               ' "1234" is a substring of both E12345 and E12346, so both
                               ' contracts are expected.
                               p.Term = "1234"
                               p.Search()
                               ' Each row becomes its sub-item texts joined by spaces, so a name
                               ' can be found in any column.
                               found = p.List.Items.Cast(Of ListViewItem)().Select(Function(i) String.Join(" ", i.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(c) c.Text))).ToArray()
                               w.Close()
                           End Sub)
            Click(ugy.MainMenu, "Btn0606")
            Assert.Equal(2, found.Length)
            Assert.Contains(found, Function(f) f.Contains("Teszt Háziorvosi Praxis"))
        End Using
    End Sub

End Class
