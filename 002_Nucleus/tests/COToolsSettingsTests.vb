Imports System.IO
Imports System.Windows.Forms
Imports telroZo.Nucleus
Imports Xunit

''' <summary>
''' CO's settings dialog (Beallitasok, CO job 20) behind the licence gate, opened from the menu and
''' worked as a user works it: the configuration saved, a licence file refused, the database
''' operations, the templates, the prescription test print, the administrator's tools, the user
''' options and the corrections.
''' </summary>
Public Class COToolsSettingsTests

    ''' <summary>Opens the settings from the menu, does <paramref name="work"/> on the dialog (the windows it opens answered by the next answers) and closes it.</summary>
    Private Shared Sub InSettings(co As Global.Nucleus.NucleusCO, work As Action(Of Form))
        Dialogs.Answer(Sub(f) f.BeginInvoke(Sub()
                                                work(f)
                                                If Not f.IsDisposed Then f.Close()
                                            End Sub))
        Click(co.MainMenu, "Setup")
    End Sub

    ''' <summary>Clicks the dialog's button of that name once its page is chosen.</summary>
    Private Shared Sub Press(f As Control, name As String)
        COCardTests.Press(f, name)
    End Sub

    Private Shared Function Field(Of T As Control)(f As Control, name As String) As T
        Return CType(f.Controls.Find(name, True).Single(), T)
    End Function

    ''' <summary>Unlocks the administrator's tools with the password the installation stores.</summary>
    Private Shared Sub AdminLogin(f As Form)
        Field(Of TextBox)(f, "AdminPWD").Text = "rendszergazda"
        Press(f, "B_AdminLogin")
    End Sub

    Private Shared Function BeginWithAdmin() As Global.Nucleus.NucleusCO
        Dialogs.Reset()
        Dim co = BeginCO()
        App.DBConn.SetConfig("AdminPWD", NucleusApplication.Security.GenerateHash("rendszergazda", New Text.UnicodeEncoding))
        Return co
    End Function

    <Fact>
    Public Sub CO20_Settings_SavesTheConfiguration()
        Dialogs.Reset()
        Dim co = BeginCO()
        Dim arch = Path.Combine(App.AppDataFolder, "Archivum")
        App.AppConfigFile = "Nucleus.config"
        Try
            InSettings(co, Sub(f)
                               Field(Of TextBox)(f, "ArchiveFolder").Text = arch
                               Field(Of TextBox)(f, "SzolgTelefon").Text = "06 1 234 5678"
                               Press(f, "OK_Button")
                           End Sub)
            Assert.Equal(arch, XDocument.Load(Path.Combine(App.AppDataFolder, "Nucleus.config")).Root.Element("ArchFolder").Value)
            Assert.Equal(arch, App.ArchiveFolder)
            Assert.Contains("06 1 234 5678", App.DBConn.GetSzolgXml(1))
        Finally
            App.AppConfig.ArchFolder = ""
        End Try
    End Sub

    <Fact>
    Public Sub CO20_Settings_ALicenceFileIsRefusedWithItsMessage()
        Dialogs.Reset()
        Dim co = BeginCO()
        Dim lic = Path.Combine(App.AppDataFolder, "NucleusCO.lic")
        File.WriteAllText(lic, "<Licensz><NucleusCO LICENCE_KEY=""bm90IHRoZSBoYXNo"" />" &
                               "<Szolgaltato AZON=""E12345"" NYILVTSZAM=""R12345"" ANTSZ_ENG=""123/2020"" NEV=""Teszt Háziorvosi Praxis"" />" &
                               "<Orvos PECSET=""12345"" NEV=""Dr. Teszt Elek"" /></Licensz>")
        Dim provider = ""
        InSettings(co, Sub(f)
                           Dialogs.Answer(Sub(d)
                                              d.Controls.OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = lic
                                              d.Controls.OfType(Of Button)().First(Function(b) b.Text = "Open").PerformClick()
                                          End Sub)
                           Press(f, "B_LoadLicence")
                           provider = Field(Of TextBox)(f, "SzolgNeve").Text
                       End Sub)
        Assert.Contains("Licenszfájl olvasása: A licenszfájl korrupt!", Dialogs.Messages)
        Assert.Contains("Licenszfájl hiba: A megadott licenszfájl a kiválasztott adatbázishoz nem használható", Dialogs.Messages)
        Assert.Equal("", provider)
        Assert.Equal("", App.AppConfig.LicKey)
    End Sub

    <Fact>
    Public Sub CO20_Settings_DatabaseConnectionCheckAndLocalBackup()
        Dialogs.Reset()
        Dim co = BeginCO()
        Dim folder = Path.Combine(App.AppDataFolder, "Mentes")
        Directory.CreateDirectory(folder)
        InSettings(co, Sub(f)
                           Press(f, "B_DBConn")
                           Dialogs.Answer(DialogResult.Yes)
                           Dialogs.Answer(Sub(d)
                                              CType(d.GetType().GetField("owner", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(d), FolderBrowserDialog).SelectedPath = folder
                                              d.Controls.Cast(Of Control)().SelectMany(Function(c) c.Controls.Cast(Of Control)().Concat({c})).OfType(Of Button)().First(Function(b) b.Text = "OK").PerformClick()
                                          End Sub)
                           Press(f, "B_DBBackup")
                       End Sub)
        Assert.Contains("Csatlakozás az adatbázishoz: Az adatbázis csatlakozás sikerült", Dialogs.Messages)
        Assert.Contains("Adatbázis mentése: Az adatbázis mentése befejeződött.", Dialogs.Messages)
        Assert.True(File.Exists(Path.Combine(folder, "praxis.sdf.backup")))
        Assert.True(App.DBConn.TestConnection())
    End Sub

    <Fact>
    Public Sub CO20_Settings_PrescriptionTestPrintWithoutAChosenPrinterAsksForOne()
        Dialogs.Reset()
        Dim co = BeginCO()
        InSettings(co, Sub(f) Press(f, "B_TesztRecept"))
        Assert.Contains("Teszt nyomtatás: Válasszon ki egy nyomtatót a listából!", Dialogs.Messages)
    End Sub

    <Fact>
    Public Sub CO20_Settings_AdminPasswordUnlocksTheProtectedToolsAWrongOneIsRefused()
        Dim co = BeginWithAdmin()
        Dim unlocked As Boolean(), relocked As Boolean()
        InSettings(co, Sub(f)
                           Dim tools = {"B_Config", "B_CreateDocs", "B_KorrAdmin", "B_FEOR", "RGTools"}
                           AdminLogin(f)
                           unlocked = tools.Select(Function(t) f.Controls.Find(t, True).Single().Enabled).ToArray()
                           Field(Of TextBox)(f, "AdminPWD").Text = "tévedés"
                           Press(f, "B_AdminLogin")
                           relocked = tools.Select(Function(t) f.Controls.Find(t, True).Single().Enabled).ToArray()
                       End Sub)
        Assert.All(unlocked, Sub(b) Assert.True(b))
        Assert.All(relocked, Sub(b) Assert.False(b))
        Assert.Contains("Rendszergazda belépés: Hibás jelszó!", Dialogs.Messages)
    End Sub

    <Fact>
    Public Sub CO20_Settings_UserOptionsAreStored()
        Dialogs.Reset()
        Dim co = BeginCO()
        Dim offered As String() = Nothing
        InSettings(co, Sub(f)
                           Dialogs.Answer(Sub(d)
                                              Dim boxes = d.Controls.Find("CHK1", True).Concat(d.Controls.Find("CHK2", True)).OfType(Of CheckBox)().ToList()
                                              offered = boxes.Select(Function(b) b.Text).ToArray()
                                              boxes(1).Checked = True
                                              d.Controls.Find("OK", True).OfType(Of Button)().Single().PerformClick()
                                          End Sub)
                           Press(f, "B_UserSettings")
                       End Sub)
        Dim rows = App.DBConn.RunSqlToList("SELECT ConfigPar FROM Config WHERE ResourceName='UserPar' ORDER BY Version")
        Assert.Equal(rows.Take(2), offered)
        Assert.Equal({"false", "true"}, App.DBConn.RunSqlToList("SELECT ConfigString FROM Config WHERE ResourceName='UserPar' ORDER BY Version").Take(2))
        Assert.True(CBool(GetType(NucleusApplication.Options).GetProperty(rows(1)).GetValue(App.GlobalOptions)))
    End Sub

End Class
