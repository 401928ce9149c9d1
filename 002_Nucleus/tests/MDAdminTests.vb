Imports System.Windows.Forms
Imports Nucleus
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports Xunit

''' <summary>
''' MD jobs of the Funkciók and Nővér menus that need no card (MD 37–44), begun behind the
''' licence gate and run from their menu entries.
''' </summary>
Public Class MDAdminTests

    <Fact>
    Public Sub MD37_SwitchPractice_MakesTheChosenPracticeTheUsers()
        Dialogs.Reset()
        Dim md = BeginMD()
        App.DBConn.RunSqlAddRecord("Szolgltato", 2, "E98765432", 0, 0, "<Record Azonosito=""E98765432"" Rendeles=""Ortopédia"" Telepules=""Szeged"" Cimsor=""Kő utca 2."" OTHAzon=""654321"" />")
        Dim offered As String = Nothing
        Dialogs.Answer(Sub(f)
                           offered = String.Join("|", f.Controls.Find("OPT2", True).Select(Function(c) c.Text))
                           CType(f.Controls.Find("OPT2", True)(0), Button).PerformClick()
                       End Sub)
        Click(md.MainMenu, "CHGREND")
        Assert.Equal("E98765432 - Ortopédia (Szeged, Kő utca 2.)", offered)
        Assert.Equal(2, App.LoggedInUser.Praxis)
        Assert.Equal("E98765432", App.SzolgaltatoAdatok.Azonosito)
    End Sub

    <Fact>
    Public Sub MD38_DataImport_TakesOverThePatientsOfAnotherDatabaseAndConvertsTheirPrescriptions()
        Dialogs.Reset()
        Dim source = IO.Path.Combine(IO.Path.GetTempPath(), $"nucleus-src-{Guid.NewGuid():N}.sdf")
        Assert.True(App.DBConnect("4.0", source, ""), App.DBConnectError)
        Dim root = NewPatient("Minta", "Mária", "111 111 110", "1950.01.01")
        App.DBConn.RunSqlAddRecord("Recept", 1, "123456789", root, root, "2|x|2|1x1|1|I10|60")
        Dim md = BeginMD()
        Dim log As String = Nothing
        Dialogs.Answer(Sub(f)
                           Dialogs.Answer(Sub(fd) PickFile(fd, source))
                           f.BeginInvoke(Sub()
                                             f.Controls.OfType(Of FlowLayoutPanel).First().Controls.OfType(Of Button).First().PerformClick()
                                             log = f.Controls.OfType(Of TextBox).First().Text
                                             f.Close()
                                         End Sub)
                       End Sub)
        Click(md.MainMenu, "DATAIMP")
        Assert.Contains("Minta Mária (111111110): átvéve.", log)
        Dim newRoot = DataModel.Person.GetID("111111110")
        Assert.Equal("Minta Mária", DataModel.Person.GetPerson(newRoot, True).Nev)
        Dim recept = CStr(App.DBConn.RunScalarQry($"SELECT XML FROM Data WHERE RecordType='Recept' AND Root={newRoot}"))
        Assert.Contains("DOZIS=""1x1""", recept)
        Assert.Contains("JOGCIM=""ALT""", recept)
        Assert.Contains("BETEG_NEV=""Minta Mária""", recept)
    End Sub
    <Fact>
    Public Sub MD39_ScreeningImport_TakesOverTheScreeningsWithTheirPatients()
        Dialogs.Reset()
        Dim source = IO.Path.Combine(IO.Path.GetTempPath(), $"nucleus-src-{Guid.NewGuid():N}.sdf")
        Assert.True(App.DBConnect("4.0", source, ""), App.DBConnectError)
        For Each p In {("Minta", "Mária", "111 111 110"), ("Teszt", "Tamás", "222 222 220")}
            Dim r = NewPatient(p.Item1, p.Item2, p.Item3, "1950.01.01")
            Dim card = App.DBConn.RunSqlAddRecord("SZURNAPLO", 1, "", r, r, "<Record />")
            App.DBConn.RunSqlAddRecord("SUMMARY", 1, "", card, card, $"<Record OSSZEFOGLALO=""{p.Item2} ép"" />")
            App.DBConn.RunSqlCmd($"INSERT INTO Kartonok (RecordID, Root, Type, DateOpen) VALUES ({card}, {r}, 'SZURES1', '20240305')")
        Next
        Dim md = BeginMD()
        Dim known = NewPatient("Minta", "Mária", "111 111 110", "1950.01.01")
        Dim log As String = Nothing
        Dialogs.Answer(Sub(f)
                           Dialogs.Answer(Sub(fd) PickFile(fd, source))
                           f.BeginInvoke(Sub()
                                             f.Controls.OfType(Of FlowLayoutPanel).First().Controls.OfType(Of Button).First().PerformClick()
                                             log = f.Controls.OfType(Of TextBox).First().Text
                                             f.Close()
                                         End Sub)
                       End Sub)
        Click(md.MainMenu, "SZURIMP")
        Assert.Contains("Minta Mária (111111110), 20240305: átvéve.", log)
        Assert.Contains("Teszt Tamás (222222220), 20240305: átvéve (új páciens).", log)
        Assert.Contains("Kész. Átvett szűrések: 2 / 2.", log)
        For Each p In {(known, "Mária ép"), (DataModel.Person.GetID("222222220"), "Tamás ép")}
            Dim card = App.DBConn.RunScalarQry($"SELECT RecordID FROM Kartonok WHERE Type='SZURES1' AND Root={p.Item1}")
            Assert.Contains(p.Item2, CStr(App.DBConn.RunScalarQry($"SELECT XML FROM Data WHERE RecordType='SUMMARY' AND Root={card}")))
        Next
    End Sub


    ''' <summary>A patient as the master card stores one: the root, the personal data, the TAJ link.</summary>
    Private Shared Function NewPatient(family As String, given As String, taj As String, born As String) As Long
        Dim root = App.DBConn.RunSqlAddRecord("Regiszter", 1, "1", 0, 0, "<Record />")
        App.DBConn.RunSqlCmd($"UPDATE Data SET Root={root} WHERE ID={root}")
        App.DBConn.RunSqlAddRecord("SzemAdatok", 1, $"{family} {given}", root, root, $"<Record CSALADI_NEV=""{family}"" KERESZTNEV=""{given}"" SZUL_IDO=""{born}"" NEM=""2 - Nő"" TAJSZAM=""{taj}"" />")
        App.DBConn.RunSqlCmd($"INSERT INTO TAJ (Root, TAJ) VALUES ({root}, '{taj}')")
        App.DBConn.RunSqlCmd($"INSERT INTO Kartonok (RecordID, Root, Type, DateOpen) VALUES ({root}, {root}, 'Törzskarton', '{Today:yyyyMMdd}')")
        Return root
    End Function

    ''' <summary>Picks the file in the open-file dialog as a user does: types its path and clicks Open.</summary>
    Private Shared Sub PickFile(dialog As Form, file As String)
        All(dialog).OfType(Of ComboBox)().Single(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown AndAlso c.Text = "").Text = file
        All(dialog).OfType(Of Button)().Single(Function(b) b.Text = "Open").PerformClick()
    End Sub

    Private Shared Iterator Function All(c As Control) As IEnumerable(Of Control)
        For Each x As Control In c.Controls
            Yield x
            For Each y In All(x)
                Yield y
            Next
        Next
    End Function

End Class
