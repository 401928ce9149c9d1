Imports telroZo.Nucleus.Common.ReportWindows

''' <summary>
''' GP job 45 behind the licence gate, against the EESZT stand-in: the master card's eProfile page
''' (the download, the DÖR override for a patient who closed the profile, the profile changes sent)
''' and the visit sheet's eKatalógus answer.
''' </summary>
Public Class GPCard3EESZTTests

    ''' <summary>The stand-in knowing the doctor and the patient (who closed the eProfile by DÖR) with two profile entries.</summary>
    Private Shared Function Server() As EESZTStandIn.EESZTServer
        Return StandIn(MintaMaria & ";DOR", "PROFIL;111 111 110;Kategoria=Allergia;Nev=Penicillin", "PROFIL;111 111 110;Kategoria=Krónikus betegség;Kod=J4590;Nev=Asztma")
    End Function

    <Fact>
    Public Sub GP45_EProfil_TheDOROverrideOpensThePatientsClosedProfile()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Using s = Server()
            Dim card = NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
            Press(card, "_DLNDEPROFIL")
            Assert.Contains("eProfil: Az eProfil megtekintéséhez be kell jelentkezni az EESZT rendszerbe.", Dialogs.Messages)
            SignIn(gp.MainMenu).Close()
            ' The override asks for the DÖR statement, which opens for the doctor to sign.
            Dialogs.Answer(Sub(f) ButtonOf(f, "DÖR nyilatkozat").PerformClick())
            Dim breakGlass = CType(card.FindPanel("EPROFIL").GetControl("BREAKGL"), CheckBox)
            breakGlass.Checked = True
            Assert.True(breakGlass.Checked)
            Dim statement = Application.OpenForms.OfType(Of RTFDocument)().Single()
            Assert.Contains("Dr. Teszt Elek", statement.Rtf)
            statement.Close()
            ' The button writes its "in progress" page and downloads the profile into the panel.
            Dim page = CType(card.FindPanel("EPROFIL").GetControl("EPROFIL"), WebBrowser)
            Press(card, "_DLNDEPROFIL")
            Assert.True(Dialogs.WaitFor(Function() page.DocumentText.Contains("Asztma")))
            Dim asked = s.Submissions.Single(Function(q) q.@Type = "PG")
            Assert.Equal({"111 111 110", "true"}, {asked.@TAJ, asked.@BreakGlass})
            Assert.Contains("Penicillin", page.DocumentText)
            ' Two entries taken over, onto the card's chronic diseases and allergies, and one deleted through their links on the page.
            Dim take = FollowProfileLink(page, "Asztma", "get")
            FollowProfileLink(page, "Penicillin", "get")
            Dim delete = FollowProfileLink(page, "Penicillin", "del")
            Dim kron = CType(card.FindPanel("KRON_BETEGSEGEK").GetControl("_KRONBET"), Controls.nedTableView).TableControl
            Assert.True(Dialogs.WaitFor(Function() kron.Items.Count = 1))
            Assert.Equal({"J4590", "Asztma"}, {kron.Items(0).SubItems(0).Text, kron.Items(0).SubItems(1).Text})
            Assert.Equal("J4590", App.DBConn.RunScalarQry($"SELECT BNO FROM DIAG WHERE PID={card.ExtraID} AND DGT='K'"))
            Assert.True(Dialogs.WaitFor(Function() CInt(App.DBConn.RunScalarQry("SELECT COUNT(*) FROM EESZTTasks WHERE TaskType IN ('PS', 'PX') AND Status=1")) = 3))
            Assert.Contains(take.Split("_"c)(1), App.DBConn.RunSqlToList("SELECT EID FROM EESZTTasks WHERE TaskType='PS'"))
            Assert.Equal(delete.Split("_"c)(1), s.Submissions.Single(Function(q) q.@Type = "PX").@EID)
            ' The entries taken over are in the profile already: the saved card's profile changes send no copy of them.
            Assert.True(Dialogs.WaitFor(Function() CType(card.FindPanel("ALLERGIAK").GetControl("_ALT_ALLERGIAK"), Controls.nedTableView).TableControl.Items.Count = 1))
            Press(card, "BtnSave")
            Press(card, "SendToEPRO")
            Assert.Contains("eProfil frissítés: Nincs beküldendő profilváltozás!", Dialogs.Messages)
            card.Close()
        End Using
    End Sub

    <Fact>
    Public Sub GP45_SendToEProfil_TheChronicDiseasesAreSent()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Using s = Server()
            Dim root = NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110").ExtraID
            Application.OpenForms.OfType(Of nedForm)().Single().Close()
            For Each d In {("J4590", "Asztma"), ("I10H0", "Magasvérnyomás-betegség")}
                App.DBConn.DBClient.RunParametricSql("INSERT INTO DIAG (PID, DGT, BNO, BNT, DTM, RCR, RCH) VALUES (@P, 'K', @B, @N, '2020.01.01', @Now, @Now)", "@P", root, "@B", d.Item1, "@N", d.Item2, "@Now", Date.Now)
            Next
            SignIn(gp.MainMenu).Close()
            Dialogs.Answer(DialogResult.OK)       ' the patient search: the patient
            Click(gp.MainMenu, "Btn02")
            Dim card = Application.OpenForms.OfType(Of nedForm)().Single()
            ' An own drug allergy and an other allergy, entered on the card ("Új") and saved, go with them.
            For Each a In {("_GYOGYSZ_ALLERGIAK", "Metamizol"), ("_ALT_ALLERGIAK", "Parlagfű")}
                Dialogs.Answer(Sub(f)
                                   f.Controls.OfType(Of nedFormPanel)().Single().SetControlValue("ALLERG", a.Item2)
                                   PressCaption(f, "OK")
                               End Sub)
                TableTool(card.FindPanel("ALLERGIAK").GetControl(a.Item1), "Új")
            Next
            Press(card, "BtnSave")
            Press(card, "SendToEPRO")
            Assert.Contains("eProfil frissítés: Az egészségügyi profilváltozások beküldése elkezdődött.", Dialogs.Messages)
            Assert.True(Dialogs.WaitFor(Function() s.Submissions.Where(Function(t) t.@Type = "PB").Count() = 2))
            Assert.Equal({"Asztma", "Magasvérnyomás-betegség"}, s.Submissions.Where(Function(t) t.@Type = "PB").Select(Function(t) t.Element("Record").@BNT).OrderBy(Function(n) n))
            ' The open card shows them sent (green "X"), the drug allergy in its own table too.
            Dim kron = CType(card.FindPanel("KRON_BETEGSEGEK").GetControl("_KRONBET"), Controls.nedTableView).TableControl
            Assert.True(Dialogs.WaitFor(Function() kron.Items.Cast(Of ListViewItem)().All(Function(i) i.SubItems(4).Text = "X" AndAlso i.SubItems(4).BackColor = Drawing.Color.Green)))
            For Each a In {("_GYOGYSZ_ALLERGIAK", "Metamizol"), ("_ALT_ALLERGIAK", "Parlagfű")}
                Dim row = CType(card.FindPanel("ALLERGIAK").GetControl(a.Item1), Controls.nedTableView).TableControl.Items(0)
                Assert.True(Dialogs.WaitFor(Function() row.SubItems(0).Text = "X" AndAlso row.SubItems(0).BackColor = Drawing.Color.Green), a.Item2)
                Assert.Equal(a.Item2, row.SubItems(1).Text)
            Next
            card.Close()
        End Using
    End Sub

    <Fact>
    Public Sub GP45_EKatalogusAnswer_TheVisitsCatalogueEntryIsShown()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Using s = Server()
            SignIn(gp.MainMenu).Close()
            Dim card = NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
            Press(card, "UjVizsgalat")
            Dim sheet = Application.OpenForms.OfType(Of nedForm)().Last(Function(f) f.RootPanel = "BETEGFORGNAPLO")
            sheet.FindPanel("BETEGFORGNAPLO").SetComboValue("ELL_OK", "0")
            Press(sheet, "BtnSave")
            ' The answer that _EKAT shows is the one the program stored (EETL), not merely the stand-in's receipt.
            Assert.True(Dialogs.WaitFor(Function() App.DBConn.RunScalarQry($"SELECT L.ERR FROM EETD E INNER JOIN EETL L ON L.EED=E.EED WHERE E.ETY='KS' AND E.REF={sheet.RecID}") IsNot Nothing))
            Dialogs.Messages.Clear()
            Press(sheet, "_EKAT")
            Assert.Contains(Dialogs.Messages, Function(m) m.StartsWith("A beküldés eredménye:") AndAlso m.Contains("beküldve"))
            sheet.Close()
            card.Close()
        End Using
    End Sub

End Class
