Imports DevComponents.DotNetBar

Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The main window of every front-end: a bar of menus whose entries are DotNetBar
    ''' <see cref="ButtonItem"/>s, with a status line below. Clicking an entry raises the item's
    ''' Click and then <see cref="AnyButtonClicked"/> with the item as sender, so the front-end's
    ''' handler reads the case from the item's (command) name. Which cases a front-end gets is
    ''' read from <see cref="MenuDefs"/> by <see cref="NucleusApplication.FrontEnd"/>.
    ''' </summary>
    Public Class NucleusMenubar
        Inherits Form

        ''' <summary>
        ''' The menu cases: menu|name|front-ends|caption|condition. Front-ends: G = GP, U = on-call,
        ''' M = MD, C = CO. Condition: EESZT (enabled by <see cref="EnableEESZT"/>), FEMINA (shown for
        ''' the gynaecology practice), +X (shown when the program options hold X). The names Setup,
        ''' Help, VerInfo, About and Exit raise the window's own events instead of AnyButtonClicked.
        ''' </summary>
        Private Shared ReadOnly MenuDefs As String() = {
            "Páciensek|Btn02|GM|Beteg keresés|", "Páciensek|Btn02|C|Munkavállaló keresés|",
            "Páciensek|Btn0401|G|Új saját beteg felvétele|", "Páciensek|Btn0402|G|Új ambuláns beteg felvétele|",
            "Páciensek|Btn0403|G|Visszajelentett beteg felvétele|", "Páciensek|Btn04|M|Új beteg felvétele|",
            "Páciensek|Btn04|C|Új munkavállaló felvétele|", "Páciensek|Btn04|U|Hívásnapló|", "Páciensek|Btn05|C|Munkáltatók|",
            "Vizsgálatok|Btn03|GUM|Új vizsgálati lap|", "Vizsgálatok|Btn0301|M|Új szakorvosi vizsgálat|+M",
            "Vizsgálatok|Btn0302|M|Új képalkotó vizsgálat (CT/MR)|+E", "Vizsgálatok|Btn0303|M|Egynapos ellátás|",
            "Vizsgálatok|Btn0304|GM|Komplex szűrés|", "Vizsgálatok|Btn0305|C|Új alkalmassági vizsgálat|",
            "Vizsgálatok|Btn0306|C|Új vizsgálati lap|", "Vizsgálatok|Btn0307|G|Új laborlap|",
            "Vizsgálatok|Btn0308|G|Egészségügyi vélemény feljegyzés|", "Vizsgálatok|Btn0320|M|Cytológiai eset|+C",
            "Vizsgálatok|Btn0321|M|Fizioterápia/gyógytorna|+T",
            "Iratok|Btn05|GUM|Új irat|", "Iratok|Btn0501|GMC|eDokumentum kezelő|", "Iratok|Btn0502|C|Csoportos változtatások|",
            "Kimutatások|Btn0104|GUMC|Statisztikák|", "Kimutatások|Btn0105|GUC|Fertőző betegség bejelentése|",
            "Kimutatások|Btn0105|M|Csoport szerkesztő|", "Kimutatások|Btn0106|G|Indikátorok|",
            "Kimutatások|Btn0106|M|Onkocytológiai napló|", "Kimutatások|Btn0106|C|Munkavállalói adatok exportja|",
            "Kimutatások|Btn0108|GUM|Jelentések|", "Kimutatások|Btn0109|G|Praxisközösség|",
            "Kimutatások|Btn0309|G|Gyorstesztek|", "Kimutatások|Btn0309|M|Terhesgondozások|FEMINA",
            "Kimutatások|Btn0309|C|Gondozások|", "Kimutatások|Btn0310|G|CoVid'19 követés|",
            "EESZT|Btn12|GUMC|EESZT bejelentkezés|EESZT", "EESZT|Btn0311|GUMC|CoVid'19 gyorsteszt eredmény rögzítése|EESZT",
            "EESZT|Btn0399|GUMC|CoVid'19 eredmények keresése|EESZT", "EESZT|Btn0606|GUM|NEAK szociális nyilatkozat keresés|EESZT",
            "EESZT|Btn0606|C|Egészségügyi szolgáltatási szerződések|EESZT", "EESZT|TDBtn2|GUMC|DÖR felülbírálási nyilatkozat|",
            "EESZT|TDBtn3|G|TAJ ellenőrzés (aktív karton)|",
            "Eszközök|Btn0601|GUMC|Gyógyszerkereső|", "Eszközök|Btn07|GUMC|Naptár|", "Eszközök|Btn23|GM|Kommunikáció|",
            "Eszközök|Btn23|C|eMedworks|", "Eszközök|Btn13|GUMC|Teljes biztonsági mentés|",
            "Program|Setup|GUMC|Beállítások|", "Program|Help|GUMC|Online súgó|", "Program|VerInfo|GUMC|Verzióinformációk|",
            "Program|Btn14|GUM|Névjegy|", "Program|About|C|Névjegy|", "Program|Exit|GUMC|Kilépés|"}

        ''' <summary>Raised once when the window loads, before it is shown: the front-end's start-up.</summary>
        Public Event FormLoaded As EventHandler
        ''' <summary>Raised when the user closes the window or chooses Kilépés; the handler ends the program.</summary>
        Public Event AppClose As EventHandler
        ''' <summary>Raised by the Névjegy entry of a front-end that has no Btn14 case.</summary>
        Public Event AboutClicked As EventHandler
        ''' <summary>Raised by Beállítások.</summary>
        Public Event SetupBtnClicked As EventHandler
        ''' <summary>Raised by Online súgó.</summary>
        Public Event OnLineHelpClicked As EventHandler
        ''' <summary>Raised by Verzióinformációk.</summary>
        Public Event VerzioinfoClicked As EventHandler
        ''' <summary>Raised for every clicked item and executed TDBtn command; sender is a ButtonItem named as the case.</summary>
        Public Event AnyButtonClicked As EventHandler

        ''' <summary>Task-dialog command: make a backup now (runs the Btn13 case).</summary>
        Public ReadOnly Property TDBtn1 As New Command With {.Name = "TDBtn1", .Text = "Biztonsági mentés most"}
        ''' <summary>Task-dialog command: the DÖR override statement (TDBtn2 case).</summary>
        Public ReadOnly Property TDBtn2 As New Command With {.Name = "TDBtn2", .Text = "DÖR nyilatkozat"}
        ''' <summary>Task-dialog command: check the TAJ of the active card again (TDBtn3 case).</summary>
        Public ReadOnly Property TDBtn3 As New Command With {.Name = "TDBtn3", .Text = "TAJ ellenőrzés"}

        Private ReadOnly _bar As New ToolStrip With {.Dock = DockStyle.Fill, .GripStyle = ToolStripGripStyle.Hidden}
        Private ReadOnly _status As New StatusStrip With {.SizingGrip = False}
        Private ReadOnly _menus As New Dictionary(Of String, ToolStripDropDownButton)
        Private ReadOnly _views As New Dictionary(Of BaseItem, List(Of ToolStripMenuItem))
        Private ReadOnly _items As New Dictionary(Of String, ButtonItem)
        Private ReadOnly _needs As New Dictionary(Of ButtonItem, String)
        Private ReadOnly _labels As New Dictionary(Of String, ToolStripStatusLabel)
        Private ReadOnly _caption As String
        Private _barStyle As Integer
        Private _closing As Boolean
        Private _watchDog As Timer
        Private _rssTimer As Timer

        ''' <summary>Builds the window of the running front-end with the given title and version.</summary>
        Public Sub New(title As String, version As String)
            _caption = $"{title} {version}"
            Text = _caption
            StartPosition = FormStartPosition.Manual
            Location = Screen.PrimaryScreen.WorkingArea.Location
            FormBorderStyle = FormBorderStyle.FixedSingle
            MaximizeBox = False
            Dim fe = FrontEndLetter()
            For Each def In MenuDefs
                Dim f = def.Split("|"c)
                If Not f(2).Contains(fe) Then Continue For
                Dim item As New ButtonItem(f(1), f(3))
                _items(f(1)) = item
                If f(4) <> "" Then
                    _needs(item) = f(4)
                    If f(4) = "EESZT" Then item.Enabled = False Else item.Visible = False
                End If
                If f(1) = "Exit" Then item.BeginGroup = True
                AddToMenu(f(0), item)
            Next
            For Each cmd In {TDBtn1, TDBtn2, TDBtn3}
                AddHandler cmd.Executed, AddressOf Command_Executed
            Next
            Controls.Add(_bar)
            Controls.Add(_status)
            StatusLabel("PRAXIS").Spring = True
            StatusLabel("PRAXIS").TextAlign = ContentAlignment.MiddleLeft
            BarStyle = 0
            FitSize()
        End Sub

        Private Shared Function FrontEndLetter() As String
            Select Case NucleusApplication.NucleusApp.FrontEnd
                Case NucleusApplication.FE.UGY : Return "U"
                Case NucleusApplication.FE.MD : Return "M"
                Case NucleusApplication.FE.CO, NucleusApplication.FE.Community : Return "C"
                Case Else : Return "G"
            End Select
        End Function

#Region "Items"

        ''' <summary>Adds the front-end's own items (with their Click handlers) to the Funkciók menu.</summary>
        Public Sub AddCommItems(items As BaseItem())
            For Each it In items
                AddToMenu("Funkciók", it)
            Next
        End Sub

        ''' <summary>Adds the nurse's items (nurse diary entry, cooperating doctor) to the Nővér menu.</summary>
        Public Sub AddNoverItems(items As BaseItem())
            For Each it In items
                AddToMenu("Nővér", it)
            Next
        End Sub

        ''' <summary>Adds the links of the update site (laws, guides) to the Jogszabályok menu.</summary>
        Public Sub AddJogszItems(items As IEnumerable(Of BaseItem))
            If items Is Nothing Then Return
            For Each it In items
                AddToMenu("Jogszabályok", it)
            Next
        End Sub

        Private Function GetMenu(name As String) As ToolStripDropDownButton
            Dim btn As ToolStripDropDownButton = Nothing
            If Not _menus.TryGetValue(name, btn) Then
                btn = New ToolStripDropDownButton(name) With {.Name = "MNU_" & name, .ShowDropDownArrow = False}
                ' Menus made later (Funkciók, Nővér, …) go before the Program menu, which stays last.
                Dim prog As ToolStripDropDownButton = Nothing
                If _menus.TryGetValue("Program", prog) Then _bar.Items.Insert(_bar.Items.IndexOf(prog), btn) Else _bar.Items.Add(btn)
                _menus(name) = btn
                FitSize()
            End If
            Return btn
        End Function

        Private Sub AddToMenu(menuName As String, item As BaseItem)
            Dim m = GetMenu(menuName)
            If item.BeginGroup AndAlso m.DropDownItems.Count > 0 Then m.DropDownItems.Add(New ToolStripSeparator)
            m.DropDownItems.Add(MakeView(item))
        End Sub

        ''' <summary>A WinForms menu entry showing the item; the item's changes are carried over to it.</summary>
        Private Function MakeView(item As BaseItem) As ToolStripMenuItem
            Dim v As New ToolStripMenuItem With {.Name = item.Name, .Tag = item}
            ' An entry with sub-items only opens them, as a DotNetBar popup button does.
            AddHandler v.Click, Sub() If item.SubItems.Count = 0 Then item.RaiseClick()
            Dim list As List(Of ToolStripMenuItem) = Nothing
            If Not _views.TryGetValue(item, list) Then
                list = New List(Of ToolStripMenuItem)
                _views(item) = list
                AddHandler item.Changed, AddressOf Item_Changed
                AddHandler item.Click, AddressOf Item_Click
            End If
            list.Add(v)
            SyncView(v)
            Return v
        End Function

        Private Sub SyncView(v As ToolStripMenuItem)
            Dim item = CType(v.Tag, BaseItem)
            v.Text = item.Text.Replace("&", "&&")
            v.Enabled = item.Enabled
            v.Available = item.Visible
            v.Checked = item.Checked
            v.ToolTipText = item.Tooltip
            v.Image = item.Image
            For Each old In v.DropDownItems.OfType(Of ToolStripMenuItem)().ToList()
                Forget(old)
            Next
            v.DropDownItems.Clear()
            For Each s In item.SubItems
                If s.BeginGroup AndAlso v.DropDownItems.Count > 0 Then v.DropDownItems.Add(New ToolStripSeparator)
                v.DropDownItems.Add(MakeView(s))
            Next
        End Sub

        Private Sub Forget(v As ToolStripMenuItem)
            For Each c In v.DropDownItems.OfType(Of ToolStripMenuItem)()
                Forget(c)
            Next
            Dim list As List(Of ToolStripMenuItem) = Nothing
            If _views.TryGetValue(CType(v.Tag, BaseItem), list) Then list.Remove(v)
        End Sub

        Private Sub Item_Changed(sender As Object, e As EventArgs)
            OnUI(Sub()
                     For Each v In _views(CType(sender, BaseItem)).ToList()
                         SyncView(v)
                     Next
                 End Sub)
        End Sub

        Private Sub Item_Click(sender As Object, e As EventArgs)
            Dim item = CType(sender, BaseItem)
            Dim own As ButtonItem = Nothing
            If _items.TryGetValue(item.Name, own) AndAlso own Is item Then
                Select Case item.Name
                    Case "Setup" : RaiseEvent SetupBtnClicked(Me, e) : Return
                    Case "Help" : RaiseEvent OnLineHelpClicked(Me, e) : Return
                    Case "VerInfo" : RaiseEvent VerzioinfoClicked(Me, e) : Return
                    Case "About" : RaiseEvent AboutClicked(Me, e) : Return
                    Case "Exit" : Close() : Return
                End Select
            End If
            RaiseEvent AnyButtonClicked(item, e)
        End Sub

        ''' <summary>
        ''' A task-dialog command runs its menu case. The handlers read the case from a ButtonItem,
        ''' so the item of that name goes as sender; TDBtn1 (backup now) runs the backup case Btn13.
        ''' </summary>
        Private Sub Command_Executed(sender As Object, e As EventArgs)
            Dim cmd = {TDBtn1, TDBtn2, TDBtn3}.First(Function(c) c Is sender OrElse (TypeOf sender Is BaseItem AndAlso CType(sender, BaseItem).Command Is c))
            Dim target = If(cmd Is TDBtn1, "Btn13", cmd.Name)
            Dim item As ButtonItem = Nothing
            If Not _items.TryGetValue(target, item) Then item = New ButtonItem(target, cmd.Text)
            RaiseEvent AnyButtonClicked(item, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Applies the program options: entries marked with an option letter are shown only when the
        ''' options hold that letter; the pregnancy-care log only in the gynaecology practice.
        ''' </summary>
        Public Sub ApplyCustomization(options As String)
            options = If(options, "")
            For Each kv In _needs
                If kv.Value = "FEMINA" Then
                    kv.Key.Visible = NucleusApplication.NucleusApp.IsFemina
                ElseIf kv.Value.StartsWith("+") Then
                    kv.Key.Visible = options.Contains(kv.Value.Substring(1))
                End If
            Next
        End Sub

        ''' <summary>Turns on the MD entries that the program options name (M, E, C, T).</summary>
        Public Sub EnableMDExtraOptions(options As String)
            ApplyCustomization(options)
        End Sub

        ''' <summary>Enables or disables the entries that need the EESZT connection.</summary>
        Public Sub EnableEESZT(enable As Boolean)
            For Each kv In _needs.Where(Function(n) n.Value = "EESZT")
                kv.Key.Enabled = enable
            Next
        End Sub

#End Region

#Region "Status line"

        Private Function StatusLabel(key As String) As ToolStripStatusLabel
            Dim l As ToolStripStatusLabel = Nothing
            If Not _labels.TryGetValue(key, l) Then
                l = New ToolStripStatusLabel With {.Name = key, .BorderSides = ToolStripStatusLabelBorderSides.All}
                _labels(key) = l
                _status.Items.Add(l)
            End If
            Return l
        End Function

        Private Sub SetInfo(key As String, text As String, color As Color)
            OnUI(Sub()
                     Dim l = StatusLabel(key)
                     l.Text = text
                     l.ForeColor = If(color.IsEmpty, SystemColors.ControlText, color)
                     FitSize()
                 End Sub)
        End Sub

        ''' <summary>Shows a status light (DBCN, INET, CLCK, NAV, …) in the given colour; text is its tooltip.</summary>
        Public Sub SetStatus(code As String, color As Color, Optional text As String = "")
            OnUI(Sub()
                     Dim l = StatusLabel(code)
                     l.Text = code
                     l.BackColor = If(color.IsEmpty, SystemColors.Control, color)
                     l.ToolTipText = text
                     FitSize()
                 End Sub)
        End Sub

        ''' <summary>Shows the practice ("name  |  identifier") in the status line.</summary>
        Public Sub SetPraxisTitle(title As String, color As Color)
            SetInfo("PRAXIS", title, color)
        End Sub

        ''' <summary>Shows the logged-in nurse and the doctor she works for ("-" = none).</summary>
        Public Sub SetNoverInfo(nover As String, orvos As String)
            SetInfo("NOVER", $"Nővér: {nover}  |  Orvos: {orvos}", Color.Empty)
        End Sub

        ''' <summary>Shows the active employer (CO).</summary>
        Public Sub SetActiveMunk(name As String)
            SetInfo("MUNK", $"Munkáltató: {name}", Color.Empty)
        End Sub

        ''' <summary>Shows the date of the last backup; red marks an old one.</summary>
        Public Sub SetLastBackup(lastBackup As String, color As Color)
            SetInfo("BACKUP", $"Utolsó mentés: {If(String.IsNullOrEmpty(lastBackup), "nincs", lastBackup)}", color)
        End Sub

        ''' <summary>Shows the message counters; hidden while all are zero.</summary>
        Public Sub SetMessageStatus(n1 As Integer, n2 As Integer, n3 As Integer, color As Color)
            SetInfo("MSG", $"Üzenetek: {n1} / {n2} / {n3}", color)
            OnUI(Sub() StatusLabel("MSG").Available = n1 + n2 + n3 > 0)
        End Sub

        ''' <summary>Marks the window as running against the test services.</summary>
        Public Sub SetTestMode()
            Text = _caption & " - TESZT ÜZEMMÓD"
            SetStatus("TESZT", Color.Orange, "Teszt üzemmód")
        End Sub

        ''' <summary>Shows that the patient caller at the given address is in use.</summary>
        Public Sub EnableBehivo(url As String)
            SetStatus("BHÍVÓ", Color.LimeGreen, url)
        End Sub

        ''' <summary>Shows whether the eID card (eSzemélyi) client program runs on this computer.</summary>
        Public Sub CheckEszigApp()
            Dim running As Boolean
            Try
                running = Process.GetProcesses().Any(Function(p) p.ProcessName.IndexOf("eszemelyi", StringComparison.OrdinalIgnoreCase) >= 0)
            Catch ex As Exception
                running = False
            End Try
            SetStatus("ESZIG", If(running, Color.LimeGreen, Color.Empty), If(running, "Az eSzemélyi kliens fut.", "Az eSzemélyi kliens nem fut."))
        End Sub

        ''' <summary>Checks the database connection every minute and shows it on the DBCN light.</summary>
        Public Sub StartWatchDog()
            If _watchDog IsNot Nothing Then Return
            _watchDog = New Timer With {.Interval = 60000}
            AddHandler _watchDog.Tick, Sub()
                                           Dim db = NucleusApplication.NucleusApp.DBConn
                                           SetStatus("DBCN", If(db IsNot Nothing AndAlso db.TestConnection(), Color.LimeGreen, Color.Red))
                                       End Sub
            _watchDog.Start()
        End Sub

        ''' <summary>Lists the news of an RSS feed in the Hírek menu, read again every given minutes.</summary>
        Public Sub AddRSSFeed(minutes As Integer, title As String, url As String)
            _rssTimer?.Dispose()
            _rssTimer = New Timer With {.Interval = Math.Max(1, minutes) * 60000}
            AddHandler _rssTimer.Tick, Sub() LoadFeed(title, url)
            _rssTimer.Start()
            LoadFeed(title, url)
        End Sub

        Private Sub LoadFeed(title As String, url As String)
            Dim wc As New System.Net.WebClient With {.Encoding = System.Text.Encoding.UTF8}
            AddHandler wc.DownloadStringCompleted,
                Sub(s, e)
                    wc.Dispose()
                    If e.Cancelled OrElse e.Error IsNot Nothing OrElse IsDisposed Then Return
                    Try
                        Dim news = XDocument.Parse(e.Result).Descendants("item").Take(20).ToList()
                        Dim m = GetMenu("Hírek")
                        m.ToolTipText = title
                        m.DropDownItems.Clear()
                        For Each n In news
                            Dim link = CStr(n.Element("link"))
                            m.DropDownItems.Add(New ToolStripMenuItem(CStr(n.Element("title")), Nothing, Sub() Process.Start(link)))
                        Next
                    Catch ex As Exception
                        ' A page that is not an RSS feed leaves the menu as it was.
                    End Try
                End Sub
            Try
                wc.DownloadStringAsync(New Uri(url))
            Catch ex As Exception
                wc.Dispose()
            End Try
        End Sub

#End Region

#Region "Window"

        ''' <summary>The colour scheme of the bar: 0 plain, 1 coloured.</summary>
        Public Property BarStyle As Integer
            Get
                Return _barStyle
            End Get
            Set(value As Integer)
                _barStyle = value
                _bar.RenderMode = If(value = 1, ToolStripRenderMode.Professional, ToolStripRenderMode.System)
                _bar.BackColor = If(value = 1, Color.LightSteelBlue, SystemColors.Control)
            End Set
        End Property

        ''' <summary>Places the window at (x, y) when that point is on a screen, and lays the bar out vertically or horizontally.</summary>
        Public Sub SetLayout(x As Integer, y As Integer, vertical As Boolean)
            Dim p As New Point(x, y)
            If Screen.AllScreens.Any(Function(s) s.WorkingArea.Contains(p)) Then Location = p
            _bar.LayoutStyle = If(vertical, ToolStripLayoutStyle.VerticalStackWithOverflow, ToolStripLayoutStyle.HorizontalStackWithOverflow)
            FitSize()
        End Sub

        Private Sub FitSize()
            Dim b = _bar.PreferredSize
            Dim w = _status.Items.Cast(Of ToolStripItem)().Where(Function(i) i.Available).Sum(Function(i) i.GetPreferredSize(Size.Empty).Width + 4)
            ClientSize = New Size(Math.Max(Math.Max(b.Width, w) + 8, 480), b.Height + _status.PreferredSize.Height + 4)
        End Sub

        Private Sub OnUI(action As Action)
            If InvokeRequired AndAlso IsHandleCreated Then BeginInvoke(action) Else action()
        End Sub

        ''' <summary>Runs the front-end's start-up, then shows the window (the start-up may hide it meanwhile).</summary>
        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            RaiseEvent FormLoaded(Me, e)
            If IsHandleCreated AndAlso Not IsDisposed Then BeginInvoke(Sub()
                                                                          If IsDisposed Then Return
                                                                          Visible = True
                                                                          Activate()
                                                                      End Sub)
        End Sub

        ''' <summary>Keeps the window's place for the saved layout.</summary>
        Protected Overrides Sub OnMove(e As EventArgs)
            MyBase.OnMove(e)
            If Visible AndAlso WindowState = FormWindowState.Normal Then
                NucleusApplication.NucleusApp.GUI.MBarX = Left
                NucleusApplication.NucleusApp.GUI.MBarY = Top
            End If
        End Sub

        ''' <summary>
        ''' Closing by the user goes to <see cref="AppClose"/>, whose handler asks and ends the program;
        ''' a close made while it runs (or with no handler) goes through.
        ''' </summary>
        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            If e.CloseReason = CloseReason.UserClosing AndAlso Not _closing AndAlso AppCloseEvent IsNot Nothing Then
                e.Cancel = True
                _closing = True
                Try
                    RaiseEvent AppClose(Me, EventArgs.Empty)
                Finally
                    _closing = False
                End Try
            End If
            MyBase.OnFormClosing(e)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                _watchDog?.Dispose()
                _rssTimer?.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

#End Region

    End Class

End Namespace
