Imports Nucleus

''' <summary>
''' The OSAP 1021 statistics (GP job 11): the chronic diseases of the registered patients by the
''' KSH disease groups, for children and adults, men and women.
''' </summary>
Public Class OSAP1021Tests

    <Fact>
    Public Sub RefreshCountsRegisteredPatientsByDiseaseGroupAgeAndSex()
        Dim app = NucleusApplication.NucleusApp
        Dim dbFile = Path.Combine(Path.GetTempPath(), $"nucleus-osap-{Guid.NewGuid():N}.sdf")
        Assert.True(app.DBConnect("3.5", dbFile, ""), app.DBConnectError)
        app.LoggedInUser.Praxis = 0
        app.SzolgaltatoAdatok.NyilvTartSzam = "13045678"
        ' The chronic-disease table as the program's own upgrade creates it.
        Assert.True(app.DBConn.RunSqlCmd("CREATE TABLE [DIAG] ([DID] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1),[PID] BIGINT NOT NULL,[DGT] NCHAR(1) NOT NULL,[REF] BIGINT NULL,[BNO] NCHAR(5) NOT NULL,[BNT] NVARCHAR(100) NULL,[DTM] NCHAR(10) NULL,[RCD] NCHAR(1) NULL,[CMT] NVARCHAR(200) NULL,[RCR] datetime NOT NULL,[RCH] datetime NOT NULL)"))
        app.DBConn.RunSqlAddRecord("BNOSTAT", 1, "", 0, 0, "<Record><List Name=""BNO_LISTA""><ListItem BETEGSEG=""Asztma"" KEZD_BNO=""J45"" VEG_BNO=""""/></List></Record>")
        app.DBConn.RunSqlAddRecord("BNOSTAT", 2, "", 0, 0, "<Record><List Name=""BNO_LISTA""><ListItem BETEGSEG=""Cukorbetegség"" KEZD_BNO=""E10"" VEG_BNO=""E14""/><ListItem BETEGSEG=""Magasvérnyomás"" KEZD_BNO=""I10"" VEG_BNO=""I15""/></List></Record>")
        Dim today = Date.Today
        ' Root, sex, birth date, open card, chronic diseases (K) and past history (A).
        Dim patients = {
            (101, "1 - Férfi", today.AddMonths(-6), True, {"J4590"}, New String() {}),          ' boy, 0-11 months
            (102, "2 - Nő", today.AddYears(-18), True, {"J450", "J4590"}, New String() {}),     ' girl, 15-18, counted once
            (103, "1 - Férfi", today.AddYears(-19), True, {"E1190", "I10"}, New String() {}),   ' man 19-24 in both groups
            (104, "2 - Nő", today.AddYears(-75), True, {"E1490"}, {"I10"}),                    ' woman 75-, past history not counted
            (105, "2 - Nő", today.AddYears(-50), False, {"E1190"}, New String() {}),            ' deregistered
            (106, "1 - Férfi", today.AddYears(-50), True, {"E15", "J46"}, New String() {})}     ' outside every group
        For Each p In patients
            app.DBConn.RunSqlAddRecord("SzemAdatok", 1, "", p.Item1, p.Item1, $"<Record NEM=""{p.Item2}"" SZUL_IDO=""{p.Item3:yyyy.MM.dd}"" />")
            app.DBConn.RunSqlCmd($"INSERT INTO Kartonok (RecordID, Root, Type, DateOpen, DateClose, Prx) VALUES ({p.Item1}, {p.Item1}, 'Törzskarton', '20200101', {If(p.Item4, "NULL", "'20240101'")}, 1)")
            For Each bno In p.Item5
                Assert.True(New Common.DataModel.Diag("K", bno) With {.BNONev = bno}.Save(p.Item1, 0))
            Next
            For Each bno In p.Item6
                Assert.True(New Common.DataModel.Diag("A", bno) With {.BNONev = bno}.Save(p.Item1, 0))
            Next
        Next

        Using form As New OSAP1021
            form.Show()
            ' The disease lists are on the third tab; the user turns to it and refreshes.
            Dim tabs = CType(form.Controls.Find("StatTabs", True).Single(), TabControl)
            tabs.SelectedTab = tabs.TabPages("TabPage3")
            CType(form.Controls.Find("BREFRESH2", True).Single(), Button).PerformClick()
            Dim cells = Function(list As String) CType(form.Controls.Find(list, True).Single(), ListView).Items.Cast(Of ListViewItem).
                Select(Function(it) String.Join(" ", it.SubItems.Cast(Of ListViewItem.ListViewSubItem).Skip(2).Select(Function(s) s.Text)))
            Assert.Equal({"1 0 0 0 1"}, cells("BETFIUK"))
            Assert.Equal({"0 0 0 1 1"}, cells("BETLANYOK"))
            Assert.Equal({"1 0 0 0 0 0 0 1", "1 0 0 0 0 0 0 1"}, cells("BETFFIAK"))
            Assert.Equal({"0 0 0 0 0 0 1 1", "0 0 0 0 0 0 0 0"}, cells("BETNOK"))
            Assert.Equal("1", form.Controls.Find("FECA305L_OSSZ", True).Single().Text)
            Assert.Equal("2", form.Controls.Find("FECA408F_OSSZ", True).Single().Text)
        End Using
    End Sub

End Class
