Imports System.Reflection

''' <summary>
''' What the front-ends' test helpers share (GP and on-call here, MD and CO in 002): a new database
''' with the practice's data as the settings dialog stores them, the main window shown without its
''' start (MainMenu_FormLoaded holds the licence check), the doctor logged in as the login form
''' logs a user in, calls of the controllers' own members, clicks on the menu, the steps on
''' windows that every front-end's tests take (controls found, buttons pressed, cards, documents,
''' the settings dialog, a document's field popup), the update site's databases taken over and the
''' EESZT stand-in with the doctor signed in.
''' </summary>
Friend Module Gate

    Friend ReadOnly App As NucleusApplication = NucleusApplication.NucleusApp
    Friend Const Doctor As String = "12345 - Dr. Teszt Elek"

    ''' <summary>
    ''' Stores the practice's Config rows ("name=value") as the settings store them before the start;
    ''' "Password:name=user|password" is a login of an outside service (a 'Password' record).
    ''' </summary>
    Friend Sub StoreSettings(settings As IEnumerable(Of String))
        For Each s In settings
            Dim name = s.Split("="c)(0), value = s.Substring(s.IndexOf("="c) + 1)
            If name.StartsWith("Password:") Then
                App.DBConn.RunSqlAddRecord("Password", 1, name.Substring(9), 1, 0, value)
            Else
                App.DBConn.SetConfig(name, value)
            End If
        Next
    End Sub

    ''' <summary>A new database with the practice: provider and doctor (the user).</summary>
    Friend Sub NewPractice(frontEnd As NucleusApplication.FE, name As String)
        ' Each test is a new start of the program: the earlier test's windows go (its main window
        ' without ending this run), so do its single-window slots and the panel definitions read from its database.
        For Each old In Application.OpenForms.Cast(Of Form)().ToList()
            If TypeOf old Is NucleusMenubar Then GetType(NucleusMenubar).GetField("AppCloseEvent", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(old, Nothing)
            old.Dispose()
        Next
        ' The earlier test's garbage is finalized now, while nothing draws: Mono's GDI+ can free
        ' memory twice ("double free or corruption") when finalizers run beside the drawing of windows.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        For Each cache In {GetType(ResourceMgr).GetField("_panels", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(App.ResMgr),
                           GetType(FormManager).GetField("_forms", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(App.FormMgr)}
            cache.Clear()
        Next
        For Each slot In App.AppForms.GetType().GetProperties().Where(Function(p) p.CanWrite)
            slot.SetValue(App.AppForms, Nothing)
        Next
        ' The configuration, screen settings and options start as a new program's (no configuration file yet).
        For Each part In {"AppConfig", "GUI", "GlobalOptions"}
            Dim f = GetType(NucleusApplication).GetField($"_{part}", BindingFlags.Instance Or BindingFlags.NonPublic)
            f.SetValue(App, Activator.CreateInstance(f.FieldType))
        Next
        App.FrontEnd = frontEnd
        App.Ver = "1.0"
        App.SWInfo = $"Nucleus {name} {App.Ver}"
        App.Banner = $"Készült a {App.SWInfo} szoftverrel"
        App.AppDataFolder = Path.Combine(Path.GetTempPath(), $"nucleus-{name}-{Guid.NewGuid():N}")
        Directory.CreateDirectory(App.AppDataFolder)
        App.ConnectionOK = False
        App.AppConfig.DBFile = Path.Combine(App.AppDataFolder, "praxis.sdf") : App.AppConfig.DBCEVer = "4.0" : App.AppConfig.DBInst = ""
        Assert.True(App.DBConnect(App.AppConfig.DBCEVer, App.AppConfig.DBFile, ""), App.DBConnectError)
        App.ConnectionOK = True
        Assert.True(App.ValidateDB(frontEnd))
        With App.SzolgaltatoAdatok
            .Azonosito = "E12345" : .Nev = "Teszt Háziorvosi Praxis" : .Telepules = "Budapest" : .Irszam = "1011"
            .Cimsor = "Fő utca 1." : .NyilvTartSzam = "R12345" : .ANTSZEng = "123/2020" : .OTHAzon = "123456"
        End With
        App.SavePraxisData("", New Orvos("12345", "Dr. Teszt Elek"))
    End Sub

    Private Function Member(target As Object, name As String) As MemberInfo
        Return target.GetType().GetMember(name, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).First()
    End Function

    ''' <summary>Calls a controller's own (private) member.</summary>
    Friend Function Run(target As Object, name As String, ParamArray args() As Object) As Object
        Return CType(Member(target, name), MethodInfo).Invoke(target, args)
    End Function

    ''' <summary>Reads a controller's own (private) field.</summary>
    Friend Function Field(target As Object, name As String) As Object
        Return CType(Member(target, name), FieldInfo).GetValue(target)
    End Function

    Friend Sub SetField(target As Object, name As String, value As Object)
        CType(Member(target, name), FieldInfo).SetValue(target, value)
    End Sub

    Friend Function Handler(target As Object, name As String) As EventHandler
        Return CType([Delegate].CreateDelegate(GetType(EventHandler), target, name), EventHandler)
    End Function

    ''' <summary>Shows the main window without its start (the licence check) and logs the doctor in.</summary>
    Friend Sub ShowMenu(menu As NucleusMenubar, callBack As EventHandler)
        GetType(NucleusMenubar).GetField("FormLoadedEvent", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(menu, Nothing)
        menu.Show()
        App.ExtCallBackHandler = callBack
        App.Restricted = App.DBConn.GetConfigTrue("Restricted")
        menu.CheckEszigApp()
        Assert.True(App.DBConn.TestConnection)
        App.LoggedInUser = New UserInfo(Doctor)
    End Sub

    ''' <summary>Every control of a window, however deep.</summary>
    Friend Iterator Function All(c As Control) As IEnumerable(Of Control)
        For Each x As Control In c.Controls
            Yield x
            For Each y In All(x)
                Yield y
            Next
        Next
    End Function

    ''' <summary>The texts of a window's labels, however deep, one after the other.</summary>
    Friend Function Labels(c As Control) As String
        Return String.Join(" ", All(c).OfType(Of Label)().Select(Function(l) l.Text))
    End Function

    ''' <summary>The window's one control of that name, however deep.</summary>
    Friend Function Find(Of T As Control)(f As Control, name As String) As T
        Dim found = f.Controls.Find(name, True)
        Assert.True(found.Length = 1, $"{name}: {found.Length} in {f.Controls.Count}")
        Return CType(found(0), T)
    End Function

    ''' <summary>The button of a window (anywhere on it) that shows that text; Nothing when it has none.</summary>
    Friend Function ButtonOf(f As Control, text As String) As Button
        Return All(f).OfType(Of Button)().FirstOrDefault(Function(b) b.Text = text)
    End Function

    ''' <summary>Turns the window to the page (tab) that holds the control, as the user clicks its tab.</summary>
    Friend Sub Turn(c As Control)
        Dim page = c.Parent
        While page IsNot Nothing AndAlso Not TypeOf page Is TabPage
            page = page.Parent
        End While
        If page IsNot Nothing Then CType(page.Parent, TabControl).SelectedTab = CType(page, TabPage)
    End Sub

    ''' <summary>Clicks a window's button of that name (a card's bar or any of its panels) as a user does, its page brought forward.</summary>
    Friend Sub Press(f As Control, name As String)
        Dim b = f.Controls.Find(name, True).OfType(Of Button)().First()
        Turn(b)
        b.PerformClick()
    End Sub

    ''' <summary>Clicks the window's button that shows that text, its page brought forward.</summary>
    Friend Sub PressCaption(f As Control, caption As String)
        Dim b = ButtonOf(f, caption)
        Turn(b)
        b.PerformClick()
    End Sub

    ''' <summary>The card window whose title starts with the text, once it is open.</summary>
    Friend Function OpenCard(title As String) As nedForm
        Dim card As nedForm = Nothing
        Assert.True(Dialogs.WaitFor(Function()
                                        card = Application.OpenForms.OfType(Of nedForm).LastOrDefault(Function(f) f.Text.StartsWith(title) AndAlso Not f.IsDisposed)
                                        Return card IsNot Nothing
                                    End Function), $"no card {title}")
        Return card
    End Function

    ''' <summary>Raises the window's Activated: Xvfb has no window manager to activate it.</summary>
    Friend Sub Activate(f As Form)
        GetType(Form).GetMethod("OnActivated", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {EventArgs.Empty})
    End Sub

    ''' <summary>Answers the next template tree: the template of that title (or name) is chosen; the titles offered are added to <paramref name="offered"/>.</summary>
    Friend Sub PickTemplate(title As String, Optional offered As List(Of String) = Nothing)
        Dialogs.Answer(Sub(f)
                           Dim tree = All(f).OfType(Of TreeView)().Single()
                           Dim nodes = tree.Nodes.Cast(Of TreeNode)().SelectMany(Function(n) n.Nodes.Cast(Of TreeNode)()).ToList()
                           offered?.AddRange(nodes.Select(Function(n) n.Text))
                           tree.SelectedNode = nodes.First(Function(n) n.Text = title OrElse CType(n.Tag, Tuple(Of String, Integer)).Item1 = title)
                           PressCaption(f, "Kiválaszt")
                       End Sub)
    End Sub

    ''' <summary>Writes a drug with the sheet's button of that name: its dialog gets the fields' values and is saved.</summary>
    Friend Sub Prescribe(sheet As Control, button As String, ParamArray fields() As (Name As String, Value As String))
        Dialogs.Answer(Sub(f)
                           For Each fld In fields
                               f.Controls(fld.Name).Text = fld.Value
                           Next
                           f.BeginInvoke(Sub() PressCaption(f, "Mentés"))
                       End Sub)
        Press(sheet, button)
    End Sub

    ''' <summary>Clicks the item of that text on the tool bar of a card's table (or of its command menu), as the user picks it.</summary>
    Friend Sub TableTool(table As Control, text As String)
        Dim bar = table.Controls.OfType(Of ToolStrip)().Single()
        Dim items = bar.Items.Cast(Of ToolStripItem)().Concat(bar.Items.OfType(Of ToolStripDropDownButton)().SelectMany(Function(d) d.DropDownItems.Cast(Of ToolStripItem)()))
        items.First(Function(i) i.Text = text).PerformClick()
    End Sub

    ''' <summary>Makes a text template in the settings' editor ("Dokumentumsablonok"): of the group (RTFSablonok, RTFSablonokB, RTFSablonokI), its name and text, saved; group Magisztrális a preparation ("Magisztrális készítmények").</summary>
    Friend Sub MakeTemplate(menu As Form, group As String, name As String, text As String)
        InSettings(menu, Sub(f)
                             Dialogs.Answer(Sub(e)
                                                If group <> "Magisztrális" Then All(e).OfType(Of ComboBox)().Single(Function(c) c.Items.Contains(group)).SelectedItem = group
                                                All(e).OfType(Of TextBox)().Single().Text = name
                                                All(e).OfType(Of RichTextBox)().Single().Text = text
                                                Later(e, Sub() PressCaption(e, "Mentés"), AddressOf e.Close)
                                            End Sub)
                             PressCaption(f, If(group = "Magisztrális", "Magisztrális készítmények", "Dokumentumsablonok"))
                         End Sub)
    End Sub

    ''' <summary>Opens the settings from the main menu and does <paramref name="work"/> on the dialog (the windows it opens answered by the answers it queues), then closes it.</summary>
    Friend Sub InSettings(menu As Form, work As Action(Of Form))
        Dim failed As Exception = Nothing
        Dialogs.Answer(Sub(f) f.BeginInvoke(Sub()
                                                Try
                                                    work(f)
                                                Catch ex As Exception
                                                    failed = ex
                                                End Try
                                                If Not f.IsDisposed Then f.Close()
                                            End Sub))
        Click(menu, "Setup")
        If failed IsNot Nothing Then Throw New Exception("The settings dialog's work failed", failed)
    End Sub

    ''' <summary>The text box (RTB) of a document window.</summary>
    Friend Function Box(doc As Form) As RichTextBox
        Return Find(Of RichTextBox)(doc, "RTB")
    End Function

    ''' <summary>Right-clicks the document's text field that follows <paramref name="label"/>, as a user does; the list of the popup it opens.</summary>
    Friend Function RightClick(doc As RTFDocument, label As String) As ListBox
        Return RightClick(Of ListBox)(doc, label)
    End Function

    ''' <summary>Right-clicks the document's text field that follows <paramref name="label"/>; the list (a finder's ListView) of the popup it opens.</summary>
    Friend Function RightClick(Of T As Control)(doc As RTFDocument, label As String) As T
        Dim b = Box(doc), p = b.GetPositionFromCharIndex(b.Text.IndexOf(label, StringComparison.Ordinal) + label.Length + 1)
        GetType(Control).GetMethod("OnMouseUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(b, {New MouseEventArgs(MouseButtons.Right, 1, p.X + 2, p.Y + 2, 0)})
        Dim popup = CType(GetType(RTFDocument).GetField("_popup", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(doc), ToolStripDropDown)
        Return All(CType(popup.Items(0), ToolStripControlHost).Control).OfType(Of T)().Single()
    End Function

    ''' <summary>The drop-down holding the popup open now under a field (a list, the BNO finder, a chart, a field's history).</summary>
    Friend Function PopupHost() As ToolStripDropDown
        Return CType(GetType(NucleusApplication).GetField("_popup", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), ToolStripDropDown)
    End Function

    ''' <summary>The one control shown in the popup open now (a list, the BNO finder, a chart, a field's history).</summary>
    Friend Function PopupControl() As Control
        Return PopupHost().Items.OfType(Of ToolStripControlHost)().Single().Control
    End Function

    ''' <summary>The list popup open now (the one F1/F2 and the macro buttons open under a field).</summary>
    Friend Function OpenPopup() As nedPopup
        Return CType(PopupControl(), nedPopup)
    End Function

    ''' <summary>Presses F2 in the box and picks the items of those texts: the first in the list F2 opens, each next one in the list the pick before opened.</summary>
    Friend Sub F2Pick(box As Control, ParamArray picks() As String)
        GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(box, {New KeyEventArgs(Keys.F2)})
        For Each pick In picks
            OpenPopup().Controls.OfType(Of ListView).Single().Items.Cast(Of ListViewItem).Single(Function(i) i.Text = pick).Selected = True
            Run(OpenPopup(), "Pick")
        Next
    End Sub

    ''' <summary>Types the text into the new row that a click below the list's rows opens, Enter ending it.</summary>
    Friend Sub AddRow(list As nedListView, text As String)
        Dim nf = BindingFlags.NonPublic Or BindingFlags.Instance
        GetType(Control).GetMethod("OnMouseUp", nf).Invoke(list, {New MouseEventArgs(MouseButtons.Left, 1, 5, list.Height - 5, 0)})
        list.EditBox.Text = text
        GetType(Control).GetMethod("OnKeyDown", nf).Invoke(list.EditBox, {New KeyEventArgs(Keys.Enter)})
    End Sub

    ''' <summary>Clicks the item of that text in the window's menu of that text, as a user picks it.</summary>
    Friend Sub PickMenu(w As Form, menu As String, item As String)
        w.MainMenuStrip.Items.OfType(Of ToolStripMenuItem)().Single(Function(m) m.Text = menu).DropDownItems.Cast(Of ToolStripItem)().Single(Function(i) i.Text = item).PerformClick()
    End Sub

    ''' <summary>
    ''' Runs the NEAK reports of the main menu (Btn0108) for this month into <paramref name="folder"/>, the report's
    ''' check box ticked and its year and month boxes filled; returns the reports window.
    ''' </summary>
    Friend Function MonthsReport(menu As Form, folder As String, check As String, yearBox As String, monthBox As String) As Form
        Dim window As Form = Nothing
        IO.Directory.CreateDirectory(folder)
        Dialogs.Answer(Sub(f)
                           window = f
                           f.Controls.Find("KimenetiFolder", True).Single().Text = folder
                           CType(f.Controls.Find(check, True).Single(), CheckBox).Checked = True
                           f.Controls.Find(yearBox, True).Single().Text = Today.ToString("yyyy")
                           f.Controls.Find(monthBox, True).Single().Text = Today.ToString("MM")
                           ' A report that stops leaves the window open: closed as a user closes it, the test goes on to fail.
                           AddHandler f.EnabledChanged, Sub() If f.Enabled AndAlso Dialogs.Messages.Any(Function(m) m.Contains("Nem várt hiba")) Then f.Close()
                           f.BeginInvoke(Sub() CType(f.Controls.Find("OK_Button", True).Single(), Button).PerformClick())
                       End Sub)
        Click(menu, "Btn0108")
        Return window
    End Function

    ''' <summary>Clicks the save button (Mentés) of a document window's tool bar.</summary>
    Friend Sub SaveDocument(w As Form)
        w.Controls.OfType(Of ToolStrip)().SelectMany(Function(t) t.Items.Cast(Of ToolStripItem)()).First(Function(i) i.Text = "Mentés").PerformClick()
    End Sub

    ''' <summary>Clicks the print button (Nyomtatás) of a document or report window's tool bar; returns the time before the click (for <see cref="PrintedPdf"/>).</summary>
    Friend Function PrintOut(w As Form) As Date
        Dim since = Date.Now
        w.Controls.OfType(Of ToolStrip)().SelectMany(Function(t) t.Items.Cast(Of ToolStripItem)()).First(Function(i) i.Text = "Nyomtatás").PerformClick()
        Return since
    End Function

    ''' <summary>
    ''' The start's steps when the update site answers (its stand-in on the site's address): the drug database
    ''' (PUPHA) and the institutions (INT) that the front-end's update file offers are taken over by DBUpdater.
    ''' </summary>
    Friend Sub TakeOverUpdates(updateFile As String)
        Using site As New WebSite.WebSite(18080, Path.Combine(AppContext.BaseDirectory, "site"))
            Dim url = Global.Nucleus.My.Resources.Resources.WebResources & "Update/" & updateFile
            Dim version = GetType(Global.Nucleus.My.Resources.Resources).Assembly.GetName().Version.ToString()
            Dim pupha = AutoUpdate.CheckForPUPHAUpdate(url, "PUPHADB", App.PuphaDBDate, version)
            If pupha <> "" Then App.PuphaDBDate = New DBUpdater().ShowDialog(pupha)
            Dim int = AutoUpdate.CheckForINTUpdate(url, "INTDB", App.DBConn.GetConfig("GYFINT"), version)
            If int <> "" Then Call New DBUpdater().ShowDialog("INT", int)
        End Using
    End Sub

    ''' <summary>The patient whom the EESZT stand-in knows in the GP, on-call and MD tests (TAJ;name;birth).</summary>
    Friend Const MintaMaria As String = "111 111 110;Minta Mária;1950.01.01"

    ''' <summary>
    ''' The EESZT stand-in, its address in EESZTURL, knowing the doctor (on call as "O" + the stamp
    ''' number), the patient (TAJ;name;birth) and the other entries.
    ''' </summary>
    Friend Function StandIn(patient As String, ParamArray entries() As String) As EESZTStandIn.EESZTServer
        Dim user = If(App.FrontEnd = NucleusApplication.FE.UGY, "O12345", "12345")
        Dim s As New EESZTStandIn.EESZTServer(0, "TECHUSER", "Technikai", {$"USER;{user};Dr. Teszt Elek", "PATIENT;" & patient}.Concat(entries).ToArray())
        App.DBConn.SetConfig("EESZTURL", s.URL)
        Return s
    End Function

    ''' <summary>Signs the doctor in to EESZT from the main menu (Btn12) as a user does; returns the login window, still open.</summary>
    Friend Function SignIn(menu As Form) As EESZT.AuthenticationForm
        Click(menu, "Btn12")
        Dim login = CType(App.AppForms.EESZTLogin, EESZT.AuthenticationForm)
        PressCaption(login, "Bejelentkezés")
        Return login
    End Function

    ''' <summary>The EESZT stand-in (<see cref="StandIn"/>) with the doctor signed in from the menu, the login window closed.</summary>
    Friend Function SignedIn(menu As Form, patient As String, ParamArray entries() As String) As EESZTStandIn.EESZTServer
        Dim s = StandIn(patient, entries)
        SignIn(menu).Close()
        Return s
    End Function

    ''' <summary>
    ''' Follows the link of the eProfile page (its kind: get, del, edt) in the row of the entry
    ''' named, as a user clicks it, with Yes to its question; returns the link.
    ''' </summary>
    Friend Function FollowProfileLink(page As WebBrowser, name As String, kind As String) As String
        Dim link = Text.RegularExpressions.Regex.Match(page.DocumentText, $"{name}</td>.*?href=""(about:{kind}_[^""]+)""").Groups(1).Value
        Dialogs.Answer(DialogResult.Yes)
        page.Navigate(link)
        Return link
    End Function

    ''' <summary>
    ''' The text (its spaces and line ends as single spaces) of the PDF that the printer's stand-in, CUPS's PDF queue,
    ''' wrote since <paramref name="since"/> into the folder PDF of the user's home and that holds all the
    ''' <paramref name="texts"/>, spaces aside (other runs print on this machine too), once it is written (a minute at most).
    ''' </summary>
    Friend Function PrintedPdf(since As Date, ParamArray texts() As String) As String
        Dim folder = Path.Combine(File.ReadLines("/etc/passwd").Select(Function(l) l.Split(":"c)).First(Function(u) u(0) = Environment.UserName)(5), "PDF")
        Dim deadline = Date.Now.AddMinutes(1)
        Do
            Dim pdfs = If(Directory.Exists(folder), New DirectoryInfo(folder).GetFiles("*.pdf"), {})
            For Each pdf In pdfs.Where(Function(f) f.LastWriteTime >= since).OrderByDescending(Function(f) f.LastWriteTime)
                Using p = Process.Start(New ProcessStartInfo("pdftotext", $"""{pdf.FullName}"" -") With {.UseShellExecute = False, .RedirectStandardOutput = True, .StandardOutputEncoding = Text.Encoding.UTF8})
                    Dim t = Text.RegularExpressions.Regex.Replace(p.StandardOutput.ReadToEnd(), "\s+", " ")
                    If texts.All(Function(x) t.Replace(" ", "").Contains(x.Replace(" ", ""))) Then Return t
                End Using
            Next
            Application.DoEvents()
            Threading.Thread.Sleep(200)
        Loop While Date.Now < deadline
        Assert.Fail($"No print since {since:HH:mm:ss} in {folder} holds {String.Join(", ", texts)}")
        Return Nothing
    End Function

    ''' <summary>Clicks the main window's menu entry of that name, as a user does.</summary>
    Friend Sub Click(menu As Form, name As String)
        Dim item = menu.Controls.OfType(Of ToolStrip)().SelectMany(Function(s) Items(s.Items)).First(Function(i) i.Name = name)
        Assert.True(item.Enabled, $"{name} is disabled")
        item.PerformClick()
    End Sub

    Private Iterator Function Items(list As ToolStripItemCollection) As IEnumerable(Of ToolStripItem)
        For Each i As ToolStripItem In list
            Yield i
            Dim dd = TryCast(i, ToolStripDropDownItem)
            If dd IsNot Nothing Then
                For Each s In Items(dd.DropDownItems)
                    Yield s
                Next
            End If
        Next
    End Function

End Module
