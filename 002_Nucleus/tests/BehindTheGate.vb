' Starts the MD or CO front-end inside a test process by repeating, step by step, the start-up
' work that follows the licence check. The two Begin functions run the same sequence: prepare a
' new practice, store the caller's Config rows, create the controller in Program, and show its
' menu. They then read settings through App.DBConn and write them onto App and, by name, onto the
' controller's members. The order is kept because later steps read what earlier ones set, for
' example App.LoggedInUser, which is built from the doctor's data. The remaining helpers point App
' at a fresh database, queue the answer to a search window, and pull positioned words out of
' printed PDFs so tests can check both the text and the layout of a print.
Imports Nucleus

''' <summary>
''' Begins the MD and CO front-ends behind the licence gate: does what Sub Main sets, creates the
''' controller as Program does, keeps MainMenu_FormLoaded (which holds the licence check) from
''' running and runs the steps that follow the check, in the same order, through the controller's
''' own members (the shared part is <see cref="Gate"/>). The update site is not reached, so the
''' steps the start skips then stay skipped. No password is stored, so the doctor of the practice
''' is the user, as the start makes it. Modal windows are answered by <see cref="Dialogs"/>.
''' </summary>
Friend Module BehindTheGate

    ''' <summary>The MD front-end behind the gate; <paramref name="settings"/>: Config rows the settings store before the start ("name=value").</summary>
    Friend Function BeginMD(ParamArray settings() As String) As Global.Nucleus.NucleusMD
        NewPractice(NucleusApplication.FE.MD, "MD")
        ' Cleared here so that only the Femina version rule or the stored ProgramOptions row can
        ' give it a value later in this sequence; BeginCO never touches it.
        App.ProgramOptions = ""
        ' The rows are stored after the practice exists and before the controller is created, so
        ' every GetConfig and GetConfigTrue below already sees them.
        StoreSettings(settings)
        ' The controller is kept in Program.MD, as the normal start keeps it, and also held
        ' locally for the steps that follow.
        Program.MD = New Global.Nucleus.NucleusMD
        Dim md = Program.MD
        ' The menu's callback is the controller's own CallBack member, obtained by name through
        ' Handler, so the menu reports to this instance.
        ShowMenu(md.MainMenu, Handler(md, "CallBack"))
        ' UseACLs is read before the practice data is loaded, and later it decides whether the
        ' call-in settings are read at all.
        App.UseACLs = App.DBConn.GetConfigTrue("UseACLs")
        App.LoadPraxisData(False, md.OrvosAdatok, md.Asszisztens, True)
        ' MD runs Upgrade1 through Upgrade6, in that order; the CO sequence stops at Upgrade5.
        For i = 1 To 6
            Run(md, $"Upgrade{i}")
        Next
        App.PuphaDBDate = App.DBConn.RunScalarQry("SELECT ConfigString From Config WHERE ConfigPar='PUPHA_Dátum'")
        Run(md, "CheckDBVer")
        Run(md, "DataConv")
        ' The user must be set here because the Lists table check, the Medio start and the login
        ' report below all read App.LoggedInUser.Azonosito.
        App.LoggedInUser = New UserInfo(md.OrvosAdatok, True)
        App.VizsgLapVersion = App.DBConn.RunScalarQry("SELECT Version FROM Config WHERE Configpar='VizsgalatiLap'")
        ' A Femina practice whose VizsgalatiLap version is neither 51 nor 52 is forced to "u". For
        ' example, version 50 gives "u", whose length of 1 blocks the stored options, the extra
        ' menu options and WLIdx.
        If App.IsFemina AndAlso App.VizsgLapVersion <> 51 AndAlso App.VizsgLapVersion <> 52 Then App.ProgramOptions = "u"
        If App.ProgramOptions.Length = 0 Then App.ProgramOptions = App.DBConn.GetConfig("ProgramOptions")
        ' With stored options "abc", a length of 3 enables the extra options with "abc" and sets
        ' WLIdx to "c", the character at index 2.
        If App.ProgramOptions.Length > 1 Then md.MainMenu.EnableMDExtraOptions(App.ProgramOptions)
        If App.ProgramOptions.Length > 2 Then SetField(md, "WLIdx", App.ProgramOptions.Chars(2).ToString())
        ' Every "O" is removed from the identifier, so "O123" looks for the table Lists123. The
        ' dictionary table changes only if that table exists.
        If App.DBConn.IsTableExists($"Lists{App.LoggedInUser.Azonosito.Replace("O", "")}") Then App.SzotarTable = $"Lists{App.LoggedInUser.Azonosito.Replace("O", "")}"
        md.MainMenu.ApplyCustomization(App.ProgramOptions)
        ' RendelesValtas is called with a single Nothing argument, filling its one parameter.
        Run(md, "RendelesValtas", New Object() {Nothing})
        ' TryParse writes straight into md.ReceptFormat. An empty or non-numeric value leaves
        ' 2009.
        If Not Integer.TryParse(App.DBConn.GetConfig("Recept formátum"), md.ReceptFormat) Then md.ReceptFormat = 2009
        ' Only the first character of WorkPlaceCode is kept. Indexing an empty value throws here,
        ' so the practice needs a non-empty row.
        App.AppConfig.Workplacecode = App.DBConn.GetConfig("WorkPlaceCode")(0)
        App.ResMgr.AddPanel("VLapHDR", 1, Global.Nucleus.My.Resources.Resources.VKartHDR, App.GUI.Colors)
        ' The user options are the Config row named by the doctor's PecsetSzam.
        App.UserOptions = App.DBConn.GetConfig(md.OrvosAdatok.PecsetSzam)
        App.IDPrinter = New NucleusApplication.ConfigPar("IDPrinter")
        App.HL7 = New NucleusApplication.ConfigPar("HL7Lab")
        SetField(md, "DoTAJCheck", App.DBConn.GetConfigTrue("TAJEll"))
        ' When DoTAJCheck is on, the check starts with the TAJELL_OFF button's checked state and
        ' both callbacks, then resumes an unfinished check. Otherwise the password state goes onto
        ' TAJELL_PWD and StartMDTajell runs.
        If CBool(Field(md, "DoTAJCheck")) Then
            App.InitTAJCheck(0, "", "", CType(Field(md, "TAJELL_OFF"), DevComponents.DotNetBar.ButtonItem).Checked, AddressOf TAJCheckConsole.TAJCheckCallBack, Handler(md, "EletutCallBack"))
            App.AppForms.TAJKonzol.ContinueNotFinishedTAJcheck()
        Else
            CType(Field(md, "TAJELL_PWD"), DevComponents.DotNetBar.ButtonItem).Checked = TAJCheckConsole.SetOJOTEPwd(False)
            Run(md, "StartMDTajell")
        End If
        SetField(md, "OffLineArchive", App.DBConn.GetConfig("OffLineArchive"))
        App.NetServerURL = App.DBConn.GetConfig("NucleusNetURL")
        App.SetArchiveFile()
        PraxisCalendar.ProcessCalendarStatus()
        SetField(md, "CommEnabled", App.DBConn.GetConfigTrue("NucleusCOMMEnabled"))
        ' The NUCKOMM button mirrors CommEnabled, so BeginMD("NucleusCOMMEnabled=true") enables
        ' it.
        CType(Field(md, "NUCKOMM"), DevComponents.DotNetBar.ButtonItem).Enabled = CBool(Field(md, "CommEnabled"))
        md.UpdateBackupInfo()
        App.LoadUserPars(md.OrvosAdatok.Nev, "MD")
        App.MainUnitID = App.DBConn.GetConfig("SzuroUnitID")
        Run(md, "EESZTInit")
        ' The title joins the provider name and identifier with two spaces on each side of the
        ' bar. Color.Empty is passed as the colour argument.
        md.MainMenu.SetPraxisTitle($"{App.SzolgaltatoAdatok.Nev}  |  {App.SzolgaltatoAdatok.Azonosito}", Drawing.Color.Empty)
        App.AppForms.BetegKereso = New Betegkereso
        ' DirectCast reaches the NewPatient event of Betegkereso, which is wired to the
        ' controller's NewPatient member.
        AddHandler DirectCast(App.AppForms.BetegKereso, Betegkereso).NewPatient, Handler(md, "NewPatient")
        App.EGYSEEnabled = True
        App.EDOCEnabled = True
        ' The print setting and the call-in URL are read only under ACLs, and the call-in button
        ' is enabled only for a non-empty URL.
        If App.UseACLs Then
            App.GlobalOptions.PrintKKList = App.DBConn.GetConfigTrue("PrintKKodList")
            SetField(md, "Behivo", App.DBConn.GetConfig("BHivoURL"))
            If CStr(Field(md, "Behivo")).Length > 0 Then md.MainMenu.EnableBehivo(CStr(Field(md, "Behivo")))
        End If
        App.AppConfig.KeepEESZTFiles = App.DBConn.GetConfigTrue("KeepEESZTFiles")
        ' A template folder that is already set is kept; the Config row is used only when none is
        ' set.
        If String.IsNullOrEmpty(App.AppConfig.TemplateFolder) Then App.AppConfig.TemplateFolder = App.DBConn.GetConfig("Templates")
        App.CustomFooter = File.Exists($"{App.AppDataFolder}\footer.rtf")
        App.LnkUrl = App.DBConn.GetConfig("LnkUrl")
        ' Any UseBNOLat value other than "false", in any letter case, updates the list in a Femina
        ' practice.
        If App.IsFemina AndAlso App.DBConn.GetConfig("UseBNOLat").ToLower <> "false" Then DataModel.Lists.UpdtBNOLat()
        Dim splash = Global.Nucleus.My.MyProject.Forms.SplashScreen
        ' The colon puts both Close and Dispose under the If, so a splash that is already disposed
        ' is left alone.
        If Not splash.IsDisposed Then splash.Close() : splash.Dispose()
        ' The login is reported only when OTHAzon is non-empty.
        If Not String.IsNullOrEmpty(App.SzolgaltatoAdatok.OTHAzon) Then CloudLog.SendLogin(App.SzolgaltatoAdatok.OTHAzon, "MD", App.Ver, App.GUID)
        md.MainMenu.StartWatchDog()
        NucleusApplication.SetStatsLogging(EESZT.EESZTService.STATS)
        App.InitializeCognitiveFunctions()
        CloudLog.SendLicInfo(App.GUID, "??")
        Dim medio As New NucleusApplication.ConfigPar("Medio")
        ' Medio is started unless its ConfigPar reports version -1.
        If medio.Version <> -1 Then App.InitializeMedio(medio.Resource, medio.ConfigString, App.LoggedInUser.Azonosito)
        App.Idopontfoglalo = New NucleusApplication.ConfigPar("Idopontfoglalo")
        Return md
    End Function

    ''' <summary>The CO front-end behind the gate; <paramref name="settings"/>: Config rows the settings store before the start ("name=value").</summary>
    Friend Function BeginCO(ParamArray settings() As String) As Global.Nucleus.NucleusCO
        ' Unlike BeginMD, ProgramOptions is not cleared here; CO never reads it in this sequence.
        NewPractice(NucleusApplication.FE.CO, "CO")
        StoreSettings(settings)
        ' Removing a handler that is not attached does nothing, so removing and then adding leaves
        ' exactly one ExceptionHandler, however many times BeginCO runs in a process.
        RemoveHandler Application.ThreadException, AddressOf NucleusApplication.ExceptionHandler
        AddHandler Application.ThreadException, AddressOf NucleusApplication.ExceptionHandler
        Program.CO = New Global.Nucleus.NucleusCO
        Dim co = Program.CO
        ShowMenu(co.MainMenu, Handler(co, "CallBack"))
        App.UseACLs = App.DBConn.GetConfigTrue("UseACLs")
        App.LoadPraxisData(False, co.OrvosAdatok, co.Asszisztens, True)
        ' CO runs Upgrade1 through Upgrade5 only.
        For i = 1 To 5
            Run(co, $"Upgrade{i}")
        Next
        App.PuphaDBDate = App.DBConn.RunScalarQry("SELECT ConfigString From Config WHERE ConfigPar='PUPHA_Dátum'")
        Run(co, "CheckDBVer")
        Run(co, "DataConv")
        App.LoggedInUser = New UserInfo(co.OrvosAdatok, True)
        Run(co, "RendelesValtas", New Object() {Nothing})
        App.AppConfig.Workplacecode = App.DBConn.GetConfig("WorkPlaceCode")(0)
        ' CO always takes the password branch; there is no DoTAJCheck choice here.
        CType(Field(co, "TAJELL_PWD"), DevComponents.DotNetBar.ButtonItem).Checked = TAJCheckConsole.SetOJOTEPwd(False)
        Run(co, "StartCOTajell")
        SetField(co, "OffLineArchive", App.DBConn.GetConfig("OffLineArchive"))
        App.NetServerURL = App.DBConn.GetConfig("NucleusNetURL")
        App.SetArchiveFile()
        PraxisCalendar.ProcessCalendarStatus()
        SetField(co, "eMedWorkSEnabled", App.DBConn.GetConfigTrue("eMedWorkSEnabled"))
        ' The EMEDW button is enabled and wired to OpenEmedWorksDialog only when eMedWorkSEnabled
        ' is true; otherwise it keeps its designer state.
        If CBool(Field(co, "eMedWorkSEnabled")) Then
            Dim emedw = CType(Field(co, "EMEDW"), DevComponents.DotNetBar.ButtonItem)
            emedw.Enabled = True
            AddHandler emedw.Click, Handler(co, "OpenEmedWorksDialog")
        End If
        co.UpdateBackupInfo()
        App.LoadUserPars(co.OrvosAdatok.Nev, "CO")
        Run(co, "EESZTInit")
        App.AppForms.BetegKereso = New Betegkereso
        App.AppForms.MunkltKereso = New Munkaltatok
        ' TOP(1) with ORDER BY RecordKey picks the first active employer card by key. A practice
        ' with none yields Nothing, and no employer is made active.
        Dim munk = App.DBConn.RunSqlToRow("SELECT TOP(1) K.RecordID, D.RecordKey FROM Kartonok K INNER JOIN Data D ON D.ID=K.RecordID WHERE K.Type='Munkáltató' AND K.Status=0 ORDER BY D.RecordKey")
        If munk IsNot Nothing Then co.SetActiveMunkaltato(CLng(munk(0)), CStr(munk(1)))
        App.EGYSEEnabled = True
        App.EDOCEnabled = True
        Dim splash = Global.Nucleus.My.MyProject.Forms.SplashScreen
        If Not splash.IsDisposed Then splash.Close() : splash.Dispose()
        If Not String.IsNullOrEmpty(App.SzolgaltatoAdatok.OTHAzon) Then CloudLog.SendLogin(App.SzolgaltatoAdatok.OTHAzon, "CO", App.Ver, App.GUID)
        co.MainMenu.StartWatchDog()
        NucleusApplication.SetStatsLogging(EESZT.EESZTService.STATS)
        Return co
    End Function

    ''' <summary>Another installation's database, a new file, connected now so that the test fills it before the start; returns its path.</summary>
    Friend Function OtherDatabase() As String
        ' The "N" format gives the GUID as 32 hex digits without dashes, so every call makes a new
        ' file name in the temp folder.
        Dim source = Path.Combine(Path.GetTempPath(), $"nucleus-src-{Guid.NewGuid():N}.sdf")
        ' From here on App.DBConn is this new database, so the test must fill it before calling a
        ' Begin function. On failure the assertion message is App.DBConnectError.
        Assert.True(App.DBConnect("4.0", source, ""), App.DBConnectError)
        Return source
    End Function

    ''' <summary>Answers the next patient (employee) search by typing the name and choosing the first patient found.</summary>
    Friend Sub Choose(name As String)
        ' Only the answer is queued; the search itself runs when the test next opens it. First
        ' throws if the window has no TextBox.
        Dialogs.Answer(Sub(f)
                           f.Controls.OfType(Of TextBox)().First().Text = name
                           f.AcceptButton.PerformClick()
                       End Sub)
    End Sub

    ''' <summary>The words of the print since <paramref name="since"/> that holds the texts (<see cref="PrintedPdf"/>), each with its left, top and bottom in points.</summary>
    Friend Function PrintedWords(since As Date, ParamArray texts() As String) As (Text As String, Left As Double, Top As Double, Bottom As Double)()
        ' PrintedPdf is called first with the same arguments; the words are then read from the PDF
        ' files.
        PrintedPdf(since, texts)
        ' The home folder is field 5 of the /etc/passwd line whose first field is the current user
        ' name, and the prints are looked for in its PDF subfolder.
        Dim folder = Path.Combine(File.ReadLines("/etc/passwd").Select(Function(l) l.Split(":"c)).First(Function(u) u(0) = Environment.UserName)(5), "PDF")
        ' The invariant culture parses coordinates such as "72.5" with a dot whatever the current
        ' culture is.
        Dim num = Function(g As Text.RegularExpressions.Group) Double.Parse(g.Value, Globalization.CultureInfo.InvariantCulture)
        ' Only files written at or after since are read, newest first, so the latest matching
        ' print wins.
        For Each pdf In New DirectoryInfo(folder).GetFiles("*.pdf").Where(Function(f) f.LastWriteTime >= since).OrderByDescending(Function(f) f.LastWriteTime)
            ' With -bbox, pdftotext writes each word with its box, and "-" sends the output to
            ' standard output, which is read as UTF-8.
            Using p = Process.Start(New ProcessStartInfo("pdftotext", $"-bbox ""{pdf.FullName}"" -") With {.UseShellExecute = False, .RedirectStandardOutput = True, .StandardOutputEncoding = Text.Encoding.UTF8})
                ' Group 1 is xMin (left), group 2 yMin (top), group 3 yMax (bottom) and group 4
                ' the word; xMax is matched but not kept.
                Dim words = Text.RegularExpressions.Regex.Matches(p.StandardOutput.ReadToEnd(), "<word xMin=""([\d.]+)"" yMin=""([\d.]+)"" xMax=""[\d.]+"" yMax=""([\d.]+)"">([^<]*)</word>").
                    Cast(Of Text.RegularExpressions.Match)().Select(Function(m) (m.Groups(4).Value, num(m.Groups(1)), num(m.Groups(2)), num(m.Groups(3)))).ToArray()
                ' All words are joined without separators and each text has its spaces removed.
                ' Words "Név:" and "Kiss" join to "Név:Kiss", which matches "Név: Kiss". The first
                ' PDF holding every text is returned.
                If texts.All(Function(x) String.Concat(words.Select(Function(w) w.Item1)).Contains(x.Replace(" ", ""))) Then Return words
            End Using
        Next
        ' When no recent PDF holds all the texts, an empty array is returned.
        Return {}
    End Function

End Module
