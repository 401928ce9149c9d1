Imports System.Windows.Forms
Imports telroZo.Common.nedForms
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.EESZT
Imports Xunit

''' <summary>
''' MD jobs on the cards (MD 45–70), begun behind the licence gate: the patient's card or sheet is
''' opened from the menu as a user opens it and the job is run by the card's button.
''' </summary>
Public Class MDAdminCardTests

    ''' <summary>A new exam sheet of Minta Mária, opened from the menu.</summary>
    Private Shared Function NewSheet(md As Global.Nucleus.NucleusMD, ByRef root As Long) As nedForm
        root = Patient("Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
        Choose("Minta")
        Click(md.MainMenu, "Btn0301")
        Return Card("VizsgalatiLap")
    End Function

    ''' <summary>Turns the card to the page that shows the panel, as the user clicks its tab.</summary>
    Private Shared Sub Turn(card As nedForm, panel As String)
        Dim page = card.FindPanel(panel).Parent
        While TypeOf page IsNot TabPage
            page = page.Parent
        End While
        CType(page.Parent, TabControl).SelectedTab = CType(page, TabPage)
    End Sub

    ''' <summary>Fills the next panel dialog with the values and presses its OK.</summary>
    Private Shared Sub FillDialog(ParamArray values As (Name As String, Value As String)())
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
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Using s = MDAdminTests.SignedIn(md)
                Dim root As Long
                Dim sheet = NewSheet(md, root)
                sheet.FindPanel("PANASZ").SetControlValue("PANASZOK", "Fejfájás")
                Press(sheet, "BtnSave")
                Assert.Equal("VizsgalatiLap", App.DBConn.RunScalarQry($"SELECT Type FROM Kartonok WHERE RecordID={sheet.RecID} AND Root={root}"))
                Assert.True(Dialogs.WaitFor(Function() EESZTService.EESZTTask("KS", sheet.RecID, True)))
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
            Dim root = Patient("Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
            App.DBConn.RunSqlAddRecord("Oltasok", 1, "Oltások", root, 0, "<Record><List Name=""OLTASOK""><ListItem DATUM=""2020.10.01"" Oltóanyag=""Influvac"" OLT_A_SZ=""A1"" Megjegyzés="""" /></List></Record>")
            Choose("Minta")
            Click(md.MainMenu, "Btn02")
            Dim master = Card("Torzskarton")
            FillDialog(("DATUM", "2024.03.05"), ("Oltóanyag", "Tetanus"), ("OLT_A_SZ", "T42"))
            Turn(master, "VEDOOLTASOK")
            Press(master, "_UJOLTAS")
            Assert.Contains("Oltóanyag=""Tetanus""", App.DBConn.GetDataXML(root, "Oltasok"))
            Dim list = CType(master.FindPanel("VEDOOLTASOK").GetControl("_OLTASOK"), ListView)
            Assert.Equal(2, list.Items.Count)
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
            diag.Items.Add(New ListViewItem({"", "Magasvérnyomás", "I10"})).Selected = True
            Dialogs.Answer(DialogResult.Yes)
            Press(sheet, "_KRONFELV")
            Assert.Contains("BNO=""I10""", App.DBConn.GetDataXML(root, "KronBetegs"))
            ' The same diagnosis again is refused.
            Dialogs.Answer(DialogResult.Yes)
            Press(sheet, "_KRONFELV")
            Assert.Contains(Dialogs.Messages, Function(m) m.Contains("már szerepel a krónikus diagnózisok között"))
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
            Call New PraxisCalendar(Nothing).AddEvent(Today.AddDays(7).AddHours(9), 0, "Kontroll", root)
            Dim shown As String() = Nothing
            Dialogs.Answer(Sub(f)
                               Dim bar = f.Controls.OfType(Of FlowLayoutPanel)().Single()
                               bar.Controls.OfType(Of TextBox)().Single().Text = "Laborvizsgálat"
                               bar.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Új esemény").PerformClick()
                               shown = f.Controls.OfType(Of ListView)().Single().Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(1).Text).ToArray()
                               f.Close()
                           End Sub)
            Press(sheet, "_NAPTAR")
            Assert.Equal({"Kontroll", "Laborvizsgálat"}, shown.OrderBy(Function(x) x))
            Assert.Equal(2L, CLng(App.DBConn.RunScalarQry($"SELECT COUNT(*) FROM Naptar WHERE Root={root}")))
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    ''' <summary>A prescription of the drug on the saved sheet, as the prescription window stores one (Data 'Recept', Receptek 'T').</summary>
    Private Shared Function Prescription(sheet As nedForm, drug As String) As Long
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
            Press(sheet, "BtnSave")
            Turn(sheet, "GYOGYSZERELES")
            Dialogs.Answer(Sub(f)
                               For Each v In {("TTT", "123456789"), ("GYOGYSZER_NEV", "Algopyrin 500 mg tabletta"), ("MENNYISEG", "1"), ("DOZIS", "3x1")}
                                   f.Controls(v.Item1).Text = v.Item2
                               Next
                               f.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Mentés").PerformClick()
                           End Sub)
            Press(sheet, "_UJAKUT")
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
            Using s = MDAdminTests.SignedIn(md)
                Dim root As Long
                Dim sheet = NewSheet(md, root)
                Press(sheet, "BtnSave")
                Dim rids = {Prescription(sheet, "Algopyrin 500 mg tabletta"), Prescription(sheet, "Rubophen 500 mg tabletta")}
                Turn(sheet, "GYOGYSZERELES")
                Press(sheet, "_RCPTSEND")
                Assert.True(Dialogs.WaitFor(Function() rids.All(Function(r) EESZTService.EESZTTask("RS", r, True))))
                Assert.Equal({"Algopyrin 500 mg tabletta", "Rubophen 500 mg tabletta"}, s.Submissions.Where(Function(t) t.@Type = "RS").Select(Function(t) t.Element("Record").Element("Recept").@GYOGYSZER_NEV))
                Assert.Equal(2L, CLng(App.DBConn.RunScalarQry($"SELECT COUNT(*) FROM Receptek WHERE Parent={sheet.RecID} AND Printed IS NOT NULL")))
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
            Using s = MDAdminTests.SignedIn(md)
                Dim root As Long
                Dim sheet = NewSheet(md, root)
                Press(sheet, "BtnSave")
                Dim rid = Prescription(sheet, "Algopyrin 500 mg tabletta")
                Turn(sheet, "GYOGYSZERELES")
                Press(sheet, "_RCPTSEND")
                Assert.True(Dialogs.WaitFor(Function() EESZTService.EESZTTask("RS", rid, True)))
                Dialogs.Answer(Sub(f)
                                   f.Controls.OfType(Of ListView)().Single().Items(0).Checked = True
                                   Dialogs.Answer(DialogResult.Yes)
                                   f.BeginInvoke(Sub()
                                                     MDAdminTests.All(f).OfType(Of Button)().Single(Function(b) b.Text = "Visszavonás").PerformClick()
                                                     f.Close()
                                                 End Sub)
                               End Sub)
                Press(sheet, "_RCPTREVK")
                Assert.True(Dialogs.WaitFor(Function() EESZTService.EESZTTask("RR", rid, True)))
                Assert.Equal(EESZTService.EESZTGetEID("RS", rid), EESZTService.EESZTGetEID("RR", rid))
                Assert.Equal(rid.ToString(), s.Submissions.Single(Function(q) q.@Type = "RR").@ID)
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
            Dim doc = Application.OpenForms.OfType(Of RTFDocument)().Single()
            Dim text = CType(doc.Controls.Find("RTB", True)(0), RichTextBox).Text
            Assert.Contains("Név: Minta Mária", text)
            Assert.Contains($"Naplósorszám: {sheet.GetControlValue("BETEGFORGNAPLO", "NAPLOSORSZAM")}", text)
            Assert.Contains("Fejfájás", text)
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD48_SendDocumentsToEHR_TheSavedOutpatientSheetReachesEESZT()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Using s = MDAdminTests.SignedIn(md)
                Dim root As Long
                Dim sheet = NewSheet(md, root)
                Press(sheet, "BtnSave")
                Press(sheet, "BtnPrint")
                Dim doc = Application.OpenForms.OfType(Of RTFDocument)().Single()
                doc.Controls.OfType(Of ToolStrip)().SelectMany(Function(t) t.Items.OfType(Of ToolStripButton)()).Single(Function(b) b.Text = "Mentés").PerformClick()
                Assert.True(Dialogs.WaitFor(Function() EESZTService.EESZTTask("ES", sheet.RecID, True)))
                Dim sent = s.Submissions.Single(Function(t) t.@Type = "ES").Element("Record")
                Assert.Equal("111 111 110", sent.@TAJ)
                Assert.EndsWith(".pdf", sent.Element("Document").@ArchiveFile)
            End Using
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

End Class
