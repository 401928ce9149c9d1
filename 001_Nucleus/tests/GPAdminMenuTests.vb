' Opens entries of the GP program's Program and Funkciók menus from the main window and checks
' what each one shows or stores. Each test resets the queued dialog answers and starts the program
' with BeginGP. It then registers callbacks for the forms a click will open and clicks the menu
' item by name. The callbacks copy texts or forms into locals, and these are asserted after the
' click returns.
Imports Nucleus

''' <summary>
''' GP jobs of the Program and Funkciók menus behind the licence gate: settings (33), about (34),
''' help and release notes (35), exit (36).
''' </summary>
Public Class GPAdminMenuTests

    <Fact>
    Public Sub GP33_Settings_SavesTheProviderData()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Dim opened As Form = Nothing
        Dialogs.Answer(Sub(f)
                           opened = f
                           Find(Of TextBox)(f, "SzolgTelefon").Text = "06-1-234-5678"
                           Find(Of CheckBox)(f, "CB_AskOnSave").Checked = True
                           ' The OK click is posted with BeginInvoke, so it runs after the
                           ' callback has returned, when the settings form's message loop picks it
                           ' up.
                           f.BeginInvoke(Sub() Find(Of Button)(f, "OK_Button").PerformClick())
                       End Sub)
        Click(gp.MainMenu, "Setup")
        Assert.IsType(Of BeallitasokGP)(opened)
        ' Both the ask-on-save flag and the provider phone number must survive the OK. The empty
        ' Messages shows that saving raised no message.
        Assert.True(App.AppConfig.AskOnSave)
        Assert.Contains("06-1-234-5678", App.DBConn.GetSzolgXml(0))
        Assert.Empty(Dialogs.Messages)
    End Sub

    <Fact>
    Public Sub GP33_Settings_TheTemplateEditorInsertsAField()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Dim text = ""
        InSettings(gp.MainMenu, Sub(f)
                                    Dialogs.Answer(Sub(e)
                                                       ' Of the editor's combo boxes, exactly one must lack
                                                       ' "RTFSablonokB" among its items, and that one is
                                                       ' taken as the field list.
                                                       Dim fields = All(e).OfType(Of ComboBox)().Single(Function(c) Not c.Items.Contains("RTFSablonokB"))
                                                       fields.SelectedItem = fields.Items.Cast(Of Object).Single(Function(i) i.ToString() = "Beteg neve")
                                                       PressCaption(e, "Mező beszúrása")
                                                       text = All(e).OfType(Of RichTextBox)().Single().Text
                                                       e.Close()
                                                   End Sub)
                                    PressCaption(f, "Dokumentumsablonok")
                                End Sub)
        ' Inserting "Beteg neve" into the empty editor leaves only its placeholder, so the whole
        ' text equals <#BETEG_NEVE>.
        Assert.Equal("<#BETEG_NEVE>", text)
    End Sub

    <Fact>
    Public Sub GP34_About_ShowsTheVersions()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Dim text = ""
        Dialogs.Answer(Sub(f)
                           text = f.Text & "|" & String.Join("|", f.Controls.OfType(Of Label)().Select(Function(l) l.Text))
                           f.Close()
                       End Sub)
        Click(gp.MainMenu, "Btn14")
        Assert.StartsWith("Névjegy", text)
        Assert.Contains("EESZT modul:", text)
    End Sub

    <Fact>
    Public Sub GP35_HelpAndReleaseNotes_ShowTheirPages()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Dim pages As New List(Of String)
        ' The pages are served by a local web site on port 18080 from the test output's "site"
        ' folder; Using stops it after both menu items.
        Using site As New WebSite.WebSite(18080, Path.Combine(AppContext.BaseDirectory, "site"))
            For Each item In {"Help", "VerInfo"}
                Dialogs.Answer(Sub(f)
                                   pages.Add(f.Text & ": " & Find(Of RichTextBox)(f, "HelpText").Text)
                                   f.Close()
                               End Sub)
                Click(gp.MainMenu, item)
            Next
        End Using
        ' (?s) lets .* cross line breaks, so each page is matched from its window title to a
        ' sentence further down.
        Assert.Matches("(?s)^Nucleus felhasználói segédlet - On-line segítség: .*A programok kézikönyvei", pages(0))
        Assert.Matches("(?s)^Változások a Nucleus GP programban - 1.0.0.0: .*Az első kiadás.", pages(1))
        Assert.Empty(Dialogs.Messages)
    End Sub

    <Fact>
    Public Sub GP36_Exit_RemindsOfTheBackupAndMakesIt()
        Dialogs.Reset()
        Dim gp = BeginGP()
        ' Three answers, in prompt order: Yes to quitting, "Biztonsági mentés most" on the
        ' missing-backup reminder, then Yes to the full backup.
        Dialogs.Answer(DialogResult.Yes)        ' quit?
        Dim reminder = ""
        Dialogs.Answer(Sub(f)
                           reminder = f.Text
                           PressCaption(f, "Biztonsági mentés most")
                       End Sub)
        Dialogs.Answer(DialogResult.Yes)        ' make the full backup?
        Click(gp.MainMenu, "Exit")
        Assert.Equal("Hiányzó biztonsági mentés", reminder)
        ' The backup writes today's date into LastBackup in the yyyy.MM.dd form.
        Assert.Equal(Today.ToString("yyyy.MM.dd"), App.DBConn.GetConfig("LastBackup"))
        Assert.True(gp.MainMenu.Visible)
    End Sub

End Class
