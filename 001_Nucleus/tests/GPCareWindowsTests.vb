Imports System.IO
Imports System.Windows.Forms
Imports Nucleus
Imports telroZo.Common.nedForms
Imports telroZo.Nucleus.Common
Imports Xunit

''' <summary>
''' GP jobs behind the licence gate that work in a window of their own, opened from the main
''' menu: the cooperating doctor, statistics, indicators, the drug finder, the calendar and the
''' full backup.
''' </summary>
Public Class GPCareWindowsTests

    <Fact>
    Public Sub GP08_CooperatingDoctor_IsTheOneTheNurseWorksFor()
        Dialogs.Reset()
        Dim gp = BeginGP()
        LoginNurse(gp, "Nővér Nóra")
        Dim offered As String = Nothing
        Dialogs.Answer(Sub(f)
                           Dim b = f.Controls.Find("OPT1", True).OfType(Of Button)().Single()
                           offered = b.Text
                           b.PerformClick()
                       End Sub)
        Click(gp.MainMenu, "DOCSL")
        Assert.Equal(Doctor, offered)
        Assert.Equal("12345", App.LoggedInUser.RepresentedOrvos)
    End Sub

    <Fact>
    Public Sub GP10_Statistics_CountThePatientsOfThePractice()
        Dialogs.Reset()
        Dim gp = BeginGP()
        NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110").Close()
        NewPatient(gp, "Teszt", "Tamás", "1990.02.02", "1 - Férfi", "333 333 330").Close()
        Dim window As Form = Nothing
        Dim result As String = ""
        Dialogs.Answer(Sub(f)
                           window = f
                           CType(f.Controls.Find("RB_KARTYASZAM", True).Single(), RadioButton).Checked = True
                           CType(f.Controls.Find("OK_Button", True).Single(), Button).PerformClick()
                           Dim doc = Application.OpenForms.OfType(Of RTFDocument)().Last()
                           result = PlainText(doc.Rtf)
                           doc.Close()
                           f.Close()
                       End Sub)
        Click(gp.MainMenu, "Btn0104")
        Assert.IsType(Of Statisztikak)(window)
        Dim total = result.Split({vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries).Single(Function(l) l.Contains("Összesen (5 + 13"))
        Assert.Matches("\s1\s+1\s+2\s*$", total)
    End Sub

    <Fact>
    Public Sub GP18_DrugSearch_ListsTheMatchingDrugs()
        Dialogs.Reset()
        Dim gp = BeginGP()
        For Each d In {("111111111", "ALGOPYRIN 500 MG TABLETTA", "N02BB02"), ("222222222", "ALGOFLEX 400 MG TABLETTA", "M01AE01"), ("333333333", "BERODUAL INHALÁCIÓS OLDAT", "R03AL01")}
            App.DBConn.DBClient.RunParametricSql("INSERT INTO GYOGYSZ (OEP_TTT, OEP_NEV, OEP_ATC) VALUES (@T, @N, @A)", "@T", d.Item1, "@N", d.Item2, "@A", d.Item3)
        Next
        Click(gp.MainMenu, "Btn0601")
        Dim finder = Application.OpenForms.OfType(Of telroZo.Nucleus.nedRecept.GyogyszerKereso)().Last()
        finder.Controls.OfType(Of Panel)().Single().Controls.OfType(Of TextBox)().Single().Text = "algo"
        finder.Controls.OfType(Of Panel)().Single().Controls.OfType(Of Button)().First(Function(b) b.Text = "Keresés").PerformClick()
        Dim list = finder.Controls.OfType(Of ListView)().Single()
        Assert.Equal({"ALGOFLEX 400 MG TABLETTA", "ALGOPYRIN 500 MG TABLETTA"}, list.Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(1).Text))
        finder.Close()
    End Sub

    <Fact>
    Public Sub GP22_FullBackup_CopiesTheDatabaseAndNotesTheDay()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Dialogs.Answer(DialogResult.Yes)
        Click(gp.MainMenu, "Btn13")
        Assert.Equal(Today.ToString("yyyy.MM.dd"), App.DBConn.GetConfig("LastBackup"))
        Assert.Single(Directory.GetFiles(Path.Combine(App.AppDataFolder, "Backup"), "praxis.sdf.*.backup"))
        Assert.Contains(Dialogs.Messages, Function(m) m.Contains("A biztonsági mentés elkészült."))
    End Sub

End Class
