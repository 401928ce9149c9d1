''' <summary>
''' CO's settings dialog (Beallitasok, CO job 20) behind the licence gate, opened from the menu and
''' worked as a user works it: the configuration saved, a licence file refused, the database
''' operations, the templates, the prescription test print, the administrator's tools, the user
''' options and the corrections.
''' </summary>
Public Class COToolsSettingsTests

    ''' <summary>Unlocks the administrator's tools with the password the installation stores.</summary>
    Private Shared Sub AdminLogin(f As Form)
        ' Must be the same plain text whose hash BeginWithAdmin stores under AdminPWD, or the
        ' press below is refused and the protected tools stay disabled.
        Find(Of TextBox)(f, "AdminPWD").Text = "rendszergazda"
        Press(f, "B_AdminLogin")
    End Sub

    Private Shared Function BeginWithAdmin() As Global.Nucleus.NucleusCO
        Dialogs.Reset()
        Dim co = BeginCO()
        ' The hash is built with UTF-16 (UnicodeEncoding); AdminLogin's plain-text password only
        ' unlocks if the dialog hashes what is typed the same way. Tests that call AdminLogin must
        ' start through this method.
        App.DBConn.SetConfig("AdminPWD", NucleusApplication.Security.GenerateHash("rendszergazda", New Text.UnicodeEncoding))
        Return co
    End Function

    <Fact>
    Public Sub CO20_Settings_SavesTheConfiguration()
        Dialogs.Reset()
        Dim co = BeginCO()
        ' The archive folder lies under the test's own data folder, so the saved path can be
        ' compared exactly against both the config file and App.ArchiveFolder.
        Dim arch = Path.Combine(App.AppDataFolder, "Archivum")
        ' Pointing AppConfigFile at a known name lets the assertion below load that very file from
        ' the data folder after OK.
        App.AppConfigFile = "Nucleus.config"
        Try
            InSettings(co.MainMenu, Sub(f)
                                        Find(Of TextBox)(f, "ArchiveFolder").Text = arch
                                        Find(Of TextBox)(f, "SzolgTelefon").Text = "06 1 234 5678"
                                        Press(f, "OK_Button")
                                    End Sub)
            ' The archive path is checked at three points: the ArchFolder element of the written
            ' XML file, the live App setting, and the provider phone number inside the provider
            ' XML kept in the database.
            Assert.Equal(arch, XDocument.Load(Path.Combine(App.AppDataFolder, "Nucleus.config")).Root.Element("ArchFolder").Value)
            Assert.Equal(arch, App.ArchiveFolder)
            Assert.Contains("06 1 234 5678", App.DBConn.GetSzolgXml(1))
            ' Before any connection (a first start), OK keeps the dialog open for the database's settings.
            Dim conn = App.DBConn
            ' Clearing the connection imitates a first start. It is restored in the Finally block
            ' so later steps and tests keep a working database.
            App.DBConn = Nothing
            Try
                Using f As New Global.Nucleus.Beallitasok
                    f.Show()
                    Press(f, "OK_Button")
                    ' Visible stays True because, without a connection, OK does not close the
                    ' dialog.
                    Assert.True(f.Visible)
                End Using
            Finally
                App.DBConn = conn
            End Try
        Finally
            ' Resets the archive folder and colour settings that OK stored, so later tests start
            ' from the default configuration.
            App.AppConfig.ArchFolder = "" : App.AppConfig.ColorScheme = "default" : App.GUI.Colors = "default"
        End Try
    End Sub

    <Fact>
    Public Sub CO20_Settings_ALicenceFileIsRefusedWithItsMessage()
        Dialogs.Reset()
        Dim co = BeginCO()
        Dim lic = Path.Combine(App.AppDataFolder, "NucleusCO.lic")
        ' The licence names a provider and a doctor, but its key does not match, so reading it
        ' must fail. The provider field staying empty shows that none of its data was taken over.
        File.WriteAllText(lic, "<Licensz><NucleusCO LICENCE_KEY=""bm99SOJdVLQoFKEr"" />" &
                               "<Szolgaltato AZON=""E12345"" NYILVTSZAM=""R12345"" ANTSZ_ENG=""123/2020"" NEV=""Teszt Háziorvosi Praxis"" />" &
                               "<Orvos PECSET=""12345"" NEV=""Dr. Teszt Elek"" /></Licensz>")
        Dim provider = ""
        InSettings(co.MainMenu, Sub(f)
                                    ' The file-picker answer is registered before the press that
                                    ' opens the picker.
                                    Dialogs.Answer(Sub(d) PickFile(d, lic))
                                    Press(f, "B_LoadLicence")
                                    provider = Find(Of TextBox)(f, "SzolgNeve").Text
                                End Sub)
        ' Both messages are expected: one from reading the file and one from the check against the
        ' selected database.
        Assert.Contains("Licenszfájl olvasása: A licenszfájl korrupt!", Dialogs.Messages)
        Assert.Contains("Licenszfájl hiba: A megadott licenszfájl a kiválasztott adatbázishoz nem használható", Dialogs.Messages)
        Assert.Equal("", provider)
        ' An empty LicKey shows the refused key was not written into the application
        ' configuration.
        Assert.Equal("", App.AppConfig.LicKey)
    End Sub

    <Fact>
    Public Sub CO20_Settings_DatabaseConnectionCheckAndLocalBackup()
        Dialogs.Reset()
        Dim co = BeginCO()
        ' The backup target is created beforehand, because the folder picker only selects an
        ' existing folder.
        Dim folder = Path.Combine(App.AppDataFolder, "Mentes")
        Directory.CreateDirectory(folder)
        InSettings(co.MainMenu, Sub(f)
                                    Press(f, "B_DBConn")
                                    ' The two answers are registered in the order the backup asks
                                    ' for them: first a Yes to the confirmation, then the target
                                    ' folder.
                                    Dialogs.Answer(DialogResult.Yes)
                                    Dialogs.Answer(Sub(d) PickFolder(d, folder))
                                    Press(f, "B_DBBackup")
                                End Sub)
        Assert.Contains("Csatlakozás az adatbázishoz: Az adatbázis csatlakozás sikerült", Dialogs.Messages)
        Assert.Contains("Adatbázis mentése: Az adatbázis mentése befejeződött.", Dialogs.Messages)
        ' The backup is named after the database file with .backup appended. The connection test
        ' afterwards shows the backup left the database usable.
        Assert.True(File.Exists(Path.Combine(folder, "praxis.sdf.backup")))
        Assert.True(App.DBConn.TestConnection())
    End Sub

    <Fact>
    Public Sub CO20_Settings_PrescriptionTestPrintWithoutAChosenPrinterAsksForOne()
        Dialogs.Reset()
        Dim co = BeginCO()
        ' Taken before the print, so PrintedPdf looks only at PDFs produced from this moment on.
        Dim since = Date.Now
        InSettings(co.MainMenu, Sub(f)
                                    ' The first press has no printer selected and must produce
                                    ' only the "choose a printer" message. The second press, made
                                    ' after the PDF entry is selected, prints the test
                                    ' prescription.
                                    Press(f, "B_TesztRecept")
                                    ' Single fails the test if the printer list has no entry
                                    ' called PDF, or more than one.
                                    Find(Of ListView)(f, "Nyomtatok").Items.Cast(Of ListViewItem)().Single(Function(i) i.Text = "PDF").Selected = True
                                    Press(f, "B_TesztRecept")
                                End Sub)
        Assert.Contains("Teszt nyomtatás: Válasszon ki egy nyomtatót a listából!", Dialogs.Messages)
        ' The printed PDF must contain the fixed test patient line and the test drug line.
        PrintedPdf(since, "Név: Teszt Beteg TAJ: 000 000 000", "TESZT GYÓGYSZER 30x")
    End Sub

    <Fact>
    Public Sub CO20_Settings_AdminPasswordUnlocksTheProtectedToolsAWrongOneIsRefused()
        Dim co = BeginWithAdmin()
        ' Enabled states are read inside the dialog callback, before the dialog closes, and
        ' asserted afterwards.
        Dim unlocked As Boolean(), relocked As Boolean()
        InSettings(co.MainMenu, Sub(f)
                                    ' The five controls that the administrator login enables;
                                    ' RGTools is a container whose Enabled covers its children.
                                    Dim tools = {"B_Config", "B_CreateDocs", "B_KorrAdmin", "B_FEOR", "RGTools"}
                                    AdminLogin(f)
                                    ' Controls.Find with True searches nested containers too;
                                    ' Single fails if a name is missing or appears twice.
                                    unlocked = tools.Select(Function(t) f.Controls.Find(t, True).Single().Enabled).ToArray()
                                    ' A wrong password after a correct one must lock the tools
                                    ' again, not just leave them as they were.
                                    Find(Of TextBox)(f, "AdminPWD").Text = "tévedés"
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
        InSettings(co.MainMenu, Sub(f)
                                    Dialogs.Answer(Sub(d)
                                                       ' The CHK1 box comes before the CHK2 box, so
                                                       ' boxes(1) is CHK2; only that one is ticked.
                                                       ' Example: captions {CHK1, CHK2} are stored as
                                                       ' "false" and "true".
                                                       Dim boxes = d.Controls.Find("CHK1", True).Concat(d.Controls.Find("CHK2", True)).OfType(Of CheckBox)().ToList()
                                                       offered = boxes.Select(Function(b) b.Text).ToArray()
                                                       boxes(1).Checked = True
                                                       d.Controls.Find("OK", True).OfType(Of Button)().Single().PerformClick()
                                                   End Sub)
                                    Press(f, "B_UserSettings")
                                End Sub)
        ' The user options are Config rows with ResourceName UserPar, ordered by Version; the
        ' first two must be the two offered captions, in the same order.
        Dim rows = App.DBConn.RunSqlToList("SELECT ConfigPar FROM Config WHERE ResourceName='UserPar' ORDER BY Version")
        Assert.Equal(rows.Take(2), offered)
        Assert.Equal({"false", "true"}, App.DBConn.RunSqlToList("SELECT ConfigString FROM Config WHERE ResourceName='UserPar' ORDER BY Version").Take(2))
        ' The second row's ConfigPar names a property of NucleusApplication.Options; reading it by
        ' reflection from GlobalOptions shows the ticked option is live in the running
        ' application, not only in the database.
        Assert.True(CBool(GetType(NucleusApplication.Options).GetProperty(rows(1)).GetValue(App.GlobalOptions)))
    End Sub

    ''' <summary>An employee's fitness exam (as the card saves one: the sheet and its opinion) with the next exam's day.</summary>
    Private Shared Sub FitnessExam(root As Long, opinion As String, nextDate As String)
        ' The exam sheet record, then its card row of type Alkalmassagi opened on 2024.03.01, then
        ' the opinion record. The opinion record uses the sheet id as both its root and extra
        ' argument, and its XML carries the opinion and the next exam date.
        Dim id = App.DBConn.RunSqlAddRecord("VizsgalatiLap", 2, "", root, 0, "<Record ELL_TIP=""2 - Időszakos alkalmassági vizsgálat"" />")
        App.DBConn.RunSqlCmd($"INSERT INTO Kartonok (RecordID,Root,Type,DateOpen,ExtraID,Status) VALUES ({id},{root},'Alkalmassagi','20240301',0,0)")
        App.DBConn.RunSqlAddRecord("Alkvel", 1, opinion, id, id, $"<Record ALK_VEL=""{opinion}"" NEXTDATE=""{nextDate}"" />")
    End Sub

    <Fact>
    Public Sub CO20_Settings_UserCorrection_MovesTheEmployeeToAnotherEmployer()
        Dialogs.Reset()
        Dim co = BeginCO()
        Dim other = COData.Employer(co, "Bánya Zrt.")
        Dim root = COData.Employee(COData.Employer(co, "Gyár Kft."), "Kiss", "Éva", "1980.02.02", "222 222 220")
        ' Gives the employee a known workplace record: employer, division and workplace. After the
        ' move the employer must change while the division is kept.
        App.DBConn.RunSqlCmd($"UPDATE Data SET XML='<Record MUNKALTATO=""Gyár Kft."" DIVIZIO=""Gyártás"" MUNKAHELY=""Üzem"" />' WHERE RecordType='DolgMunkh' AND Root={root}")
        InSettings(co.MainMenu, Sub(f)
                                    ' Later receives two steps for the correction window. The
                                    ' first picks the employee. The second chooses option OP3 and
                                    ' the new employer, runs the correction with Button1, then
                                    ' closes the window so the settings dialog can go on.
                                    Dialogs.Answer(Sub(k) Later(k, Sub()
                                                                       Choose("Kiss")
                                                                       Press(k, "B_DolgSel")
                                                                   End Sub,
                                                                   Sub()
                                                                       Find(Of RadioButton)(k, "OP3").Checked = True
                                                                       Dim list = Find(Of ComboBox)(k, "NewMunktato")
                                                                       ' The new employer is found by part of its caption;
                                                                       ' Single fails if the caption matches no entry or
                                                                       ' several.
                                                                       list.SelectedItem = list.Items.Cast(Of Object)().Single(Function(i) i.ToString().Contains("Bánya"))
                                                                       Press(k, "Button1")
                                                                       k.Close()
                                                                   End Sub))
                                    Press(f, "B_KORR")
                                End Sub)
        Assert.Contains("Korrekciók: A korrekció végrehajtva.", Dialogs.Messages)
        ' The move is checked where it is kept: the ExtraID of the employee's master card row must
        ' now be the other employer's id.
        Assert.Equal(other, CLng(App.DBConn.RunScalarQry($"SELECT ExtraID FROM Kartonok WHERE Type LIKE 'Törzskarton%' AND Root={root}")))
        Dim xml = App.DBConn.GetDataXML($"RecordType='DolgMunkh' AND Root={root}")
        Assert.Contains("MUNKALTATO=""Bánya Zrt.""", xml)
        Assert.Contains("DIVIZIO=""Gyártás""", xml)
    End Sub

    <Fact>
    Public Sub CO20_Settings_AdminCorrection_RenewsTheMasterCardsFromTheLastFitnessExam()
        Dim co = BeginWithAdmin()
        Dim root = COData.Employee(COData.Employer(co, "Gyár Kft."), "Kiss", "Éva", "1980.02.02", "222 222 220")
        ' The next-exam value "2030.06.30 08:00" is expected on the renewed master card as the key
        ' "2030.06.30", the date part only.
        FitnessExam(root, "ALKALMAS", "2030.06.30 08:00")
        InSettings(co.MainMenu, Sub(f)
                                    AdminLogin(f)
                                    ' In the correction window OPT3 chooses the fitness validity
                                    ' renewal; the Yes that follows answers its confirmation.
                                    Dialogs.Answer(Sub(d) Press(d, "OPT3"))
                                    Dialogs.Answer(DialogResult.Yes)
                                    Press(f, "B_KorrAdmin")
                                End Sub)
        Assert.Contains("Korrekció: Az alkalmassági érvényességek frissítése befejeződött.", Dialogs.Messages)
        Assert.Equal("2030.06.30", App.DBConn.GetRecordKey(root, "Torzskart"))
        Assert.Contains("ALK_STAT=""ALKALMAS""", App.DBConn.GetDataXML($"Root={root} AND RecordType='Torzskart'"))
    End Sub

    <Fact>
    Public Sub CO20_Settings_FEORRecoding_GivesTheJobsTheNewCodes()
        Dim co = BeginWithAdmin()
        Dim root = COData.Employee(COData.Employer(co, "Gyár Kft."), "Kiss", "Éva", "1980.02.02", "222 222 220")
        ' The master card is opened through the main menu and saved with code 7431. The recoding
        ' then rewrites the stored job record.
        Dim master = COData.OpenFor(co, "Btn02", "Kiss", "Törzskarton")     ' the job's FEOR-93 code typed on the master card
        master.SetControlValue("BEOSZTAS", "FEOR", "7431")
        Press(master, "BtnSave")
        master.Close()
        InSettings(co.MainMenu, Sub(f)
                                    AdminLogin(f)
                                    Dialogs.Answer(DialogResult.Yes)
                                    Press(f, "B_FEOR")
                                End Sub)
        Dim xml = App.DBConn.GetDataXML($"RecordType='Beosztas' AND Root={root}")
        ' After recoding, FEOR holds the new code with its caption, and _FEOR holds the bare code.
        ' The test checks both.
        Assert.Contains("FEOR=""7322 - Lakatos""", xml)
        Assert.Contains("_FEOR=""7322""", xml)
    End Sub

    <Fact>
    Public Sub CO20_Settings_BulkFitnessDocuments_StoresTheOpinionsOfTheEmployersEmployees()
        Dim co = BeginWithAdmin()
        Dim employer = COData.Employer(co, "Gyár Kft.")
        ' Two employees of the same employer, each given a fitness exam, so the bulk run has more
        ' than one document to create.
        Dim roots = {COData.Employee(employer, "Kiss", "Éva", "1980.02.02", "222 222 220"), COData.Employee(employer, "Nagy", "Ilona", "1985.03.03", "333 333 330")}
        For Each r In roots
            FitnessExam(r, "ALKALMAS", "2030.06.30 08:00")
        Next
        InSettings(co.MainMenu, Sub(f)
                                    AdminLogin(f)
                                    Dialogs.Answer(Sub(m)
                                                       ' Only the first employer in the list is selected;
                                                       ' both employees belong to it.
                                                       Find(Of ListView)(m, "MunkaltatokList").Items(0).Selected = True
                                                       Press(m, "B_OK")
                                                   End Sub)
                                    Press(f, "B_CreateDocs")
                                End Sub)
        ' The created documents' roots are read sorted by Root and compared with the roots in
        ' creation order, so the first employee created must have the smaller root.
        Assert.Equal(roots, App.DBConn.RunSqlToList("SELECT Root FROM Dokumentumok WHERE DocType='Alkalmassági' ORDER BY Root").Select(Function(r) CLng(r)))
        ' No nedForm may stay open after the bulk run, so the documents are created without
        ' leaving windows behind.
        Assert.Empty(Application.OpenForms.OfType(Of telroZo.Common.nedForms.nedForm)())
    End Sub

    <Fact>
    Public Sub CO20_Settings_Templates_TheDocumentTemplateAndTheMacroAreStored()
        Dialogs.Reset()
        Dim co = BeginCO()
        InSettings(co.MainMenu, Sub(f)
                                    Dialogs.Answer(Sub(t)
                                                       ' The template window's controls are reached through
                                                       ' its fields _name and _box, by name.
                                                       CType(Field(t, "_name"), TextBox).Text = "Alkalmas"
                                                       CType(Field(t, "_box"), RichTextBox).Text = "A munkavállaló a munkakörre alkalmas."
                                                       ' Saving and closing are done as two later steps on
                                                       ' the window: save first, then close.
                                                       Later(t, Sub() PressCaption(t, "Mentés"), Sub() t.Close())
                                                   End Sub)
                                    Press(f, "B_RTF_Sablonok")
                                    Dialogs.Answer(Sub(m)
                                                       CType(Field(m, "_name"), TextBox).Text = "Látásvizsgálat"
                                                       CType(Field(m, "_vizsg"), CheckBox).Checked = True
                                                       CType(Field(m, "_text"), TextBox).Text = "Látásélesség: "
                                                       PressCaption(m, "Mentés")
                                                       m.Close()
                                                   End Sub)
                                    Press(f, "B_Makrok")
                                End Sub)
        ' The stored value is RTF. Loading it into a RichTextBox turns it back into plain text so
        ' the sentence can be searched.
        Assert.Contains("A munkavállaló a munkakörre alkalmas.", New RichTextBox With {.Rtf = CStr(App.DBConn.RunScalarQry("SELECT Value FROM Lists WHERE Name='RTFSablonok' AND Code='Alkalmas'"))}.Text)
        ' Exactly one macro row with Version 2 must exist, and its key must be the macro's name.
        Assert.Equal({"Látásvizsgálat"}, App.DBConn.RunSqlToList("SELECT RecordKey FROM Data WHERE RecordType='Makro' AND Version=2"))
        Assert.Contains("Látásélesség: ", App.DBConn.GetDataXML("RecordType='Makro'"))
    End Sub

    <Fact>
    Public Sub CO20_Settings_Templates_AnUncheckedDocumentTemplateIsNoLongerOffered()
        Dialogs.Reset()
        Dim co = BeginCO()
        Dim listed As String() = Nothing
        InSettings(co.MainMenu, Sub(f)
                                    Dialogs.Answer(Sub(d)
                                                       ' The dialog must hold exactly one ListView; the
                                                       ' second column (SubItems(1)) holds the template's
                                                       ' resource name.
                                                       Dim list = All(d).OfType(Of ListView)().Single()
                                                       listed = list.Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(1).Text).ToArray()
                                                       list.Items.Cast(Of ListViewItem)().Single(Function(i) i.SubItems(1).Text = "rtf_Beutaló").Checked = False
                                                       PressCaption(d, "Mentés")
                                                   End Sub)
                                    Press(f, "B_Iratok")
                                End Sub)
        Assert.Contains("rtf_Igazolás", listed)
        ' The unchecked template's resource gets a negative Status, which keeps it from being
        ' offered. A template left checked keeps a positive Status.
        Assert.True(CInt(App.DBConn.RunScalarQry("SELECT Status FROM Resources WHERE ResourceName='rtf_Beutaló'")) < 0)
        Assert.True(CInt(App.DBConn.RunScalarQry("SELECT Status FROM Resources WHERE ResourceName='rtf_Igazolás'")) > 0)
    End Sub

    <Fact>
    Public Sub CO20_Settings_Templates_APrescriptionTemplateIsStored()
        Dialogs.Reset()
        Dim co = BeginCO()
        ' The drug row is added first so that the TTT code typed into the prescription template
        ' belongs to a drug the database knows.
        App.DBConn.DBClient.RunParametricSql("INSERT INTO GYOGYSZ (OEP_TTT, OEP_NEV) VALUES ('111111111', 'Algopyrin 500 mg tabletta')")
        InSettings(co.MainMenu, Sub(f)
                                    Dialogs.Answer(Sub(r)
                                                       ' Registered inside the template list's answer, so
                                                       ' the name prompt and the editor opened by "Új
                                                       ' sablon" are answered in turn.
                                                       Dialogs.TypeIn("Fájdalomcsillapító")
                                                       Dialogs.Answer(Sub(d)
                                                                          For Each fld In {("TTT", "111111111"), ("GYOGYSZER_NEV", "Algopyrin 500 mg tabletta"), ("MENNYISEG", "1 doboz"), ("DOZIS", "3x1")}
                                                                              d.Controls(fld.Item1).Text = fld.Item2
                                                                          Next
                                                                          ' BeginInvoke posts the press to the window's
                                                                          ' message loop, so saving happens after this answer
                                                                          ' has returned and the editor has finished opening.
                                                                          d.BeginInvoke(Sub() PressCaption(d, "Mentés"))
                                                                      End Sub)
                                                       Later(r, Sub() PressCaption(r, "Új sablon"), Sub() r.Close())
                                                   End Sub)
                                    Press(f, "B_Recept_Sablonok")
                                End Sub)
        ' The template is stored in Lists under its typed name, as XML holding the drug name and
        ' the dosage.
        Dim xml = CStr(App.DBConn.RunScalarQry("SELECT Value FROM Lists WHERE Name='ReceptSablon' AND Code='Fájdalomcsillapító'"))
        Assert.Contains("Algopyrin 500 mg tabletta", xml)
        Assert.Contains("3x1", xml)
    End Sub

    <Fact>
    Public Sub CO20_Settings_Templates_ATextTemplateIsStoredInItsList()
        Dialogs.Reset()
        Dim co = BeginCO()
        InSettings(co.MainMenu, Sub(f)
                                    Dialogs.Answer(Sub(t)
                                                       CType(Field(t, "_lists"), ComboBox).Text = "PANASZOK"
                                                       CType(Field(t, "_code"), TextBox).Text = "Hátfájás"
                                                       CType(Field(t, "_value"), TextBox).Text = "Ágyéki hátfájás, mozgásra fokozódik."
                                                       Later(t, Sub() PressCaption(t, "Mentés"), Sub() t.Close())
                                                   End Sub)
                                    Press(f, "B_Sablonok")
                                End Sub)
        ' Read back through the same list lookup the program uses, not through raw SQL.
        Assert.Equal("Ágyéki hátfájás, mozgásra fokozódik.", telroZo.Nucleus.Common.Sablonok.GetListItem("PANASZOK", "Hátfájás"))
        Assert.Contains("Szöveg sablonok: A(z) Hátfájás sablon mentése megtörtént.", Dialogs.Messages)
    End Sub

    <Fact>
    Public Sub CO20_Settings_DatabaseCommand_ListsTheAdministratorsQuery()
        Dim co = BeginWithAdmin()
        Dim employer = COData.Employer(co, "Gyár Kft.")
        COData.Employee(employer, "Kiss", "Éva", "1980.02.02", "222 222 220")
        COData.Employee(employer, "Nagy", "Ilona", "1985.03.03", "333 333 330")
        ' Filled inside the SQL window's callback, before the window closes.
        Dim status = "", rows = 0
        InSettings(co.MainMenu, Sub(f)
                                    AdminLogin(f)
                                    Dialogs.Answer(Sub(d)
                                                       d.Controls.Find("Sql", True).Single().Text = "SELECT TAJ FROM TAJ ORDER BY TAJ"
                                                       Press(d, "Run")
                                                       status = d.Controls.Find("Status", True).Single().Text
                                                       rows = Find(Of DataGridView)(d, "Result").Rows.Count
                                                       d.Close()
                                                   End Sub)
                                    Press(f, "B_RunSQLCMD")
                                End Sub)
        ' With two employees the query returns two TAJ rows. The status text and the grid rows
        ' must both be 2, so the grid shows no extra blank row for adding.
        Assert.Equal("2 sor.", status)
        Assert.Equal(2, rows)
    End Sub

End Class
