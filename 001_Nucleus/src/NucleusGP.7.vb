' Runs the GP front end's startup when the main menu form loads, and handles several menu
' commands. Startup runs in a fixed order: configuration, a database connection loop, schema
' validation, licence check, update-site check, login and password enforcement, schema upgrades,
' drug and master-data updates, maintenance, credentials, optional modules, and EESZT init. After
' that the splash screen closes and background services start. Later steps read NucleusApp state
' (AppConfig, DBConn, LoggedInUser, SzolgaltatoAdatok) set by earlier ones, so reordering can
' break them. Most failures end startup through NucleusApplication.JumpOut(MainMenu).
Imports telroZo
Imports telroZo.Common
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.ExternalConnections
Imports telroZo.Nucleus.EESZT

Partial Public Class NucleusGP

    ''' <summary>
    ''' NewVersion is true only when the update website answered; the else branch reports it
    ''' unreachable. It gates every internet-dependent step below: the clock check, provider
    ''' messages, and the drug and master-data updates. CB is the splash screen; each progress
    ''' update first checks that it has not been disposed.
    ''' </summary>
    Private Sub MainMenu_FormLoaded(sender As Object, e As EventArgs)

        Dim DBOK As Boolean = False
        Dim Version As String = My.Application.Info.Version.ToString
        Dim CB As SplashScreen = My.Forms.SplashScreen
        Dim NewVersion As Boolean

        ' The menu stays hidden and the wait cursor stays on for the whole startup. The external
        ' callback handler is assigned before configuration is read.
        MainMenu.Visible = False
        NucleusApp.ExtCallBackHandler = AddressOf CallBack
        Application.UseWaitCursor = True
        MainMenu.BringToFront()
        commonBinVersion = NucleusApplication.GetCommonBinVersion
        NucleusApp.ReadConfig()
        NucleusApp.UpdatePrinterConfig()

        If Not CB.IsDisposed Then CB.SetProgress("Csatlakozás az adatbázishoz ...")
        ' DoEvents lets the splash screen repaint the new progress text, because the next steps
        ' block the UI thread.
        Application.DoEvents()

        ' Both DBFile and DBInst empty means this machine has no configuration yet. The settings
        ' dialog opens and the config is reread. If both are still empty afterwards, the next
        ' check ends startup.
        If NucleusApp.AppConfig.DBFile = "" And NucleusApp.AppConfig.DBInst = "" Then
            Using cfg As New BeallitasokGP
                cfg.ShowDialogMsg("A program most lett először elíndítva ezen a gépen. A következő ablakban kérem adja meg az általános alapadatokat!")
            End Using
            NucleusApp.ReadConfig()
        End If

        If NucleusApp.AppConfig.DBFile = "" And NucleusApp.AppConfig.DBInst = "" Then
            NucleusApplication.JumpOut(MainMenu)
        End If

        ' Retries until a connection succeeds, with no attempt limit. A non-empty DBInst wins over
        ' DBFile and must split on '|' into exactly two parts, for example "server|database". Any
        ' other part count leaves DBOK false, so it is handled like a failed connection. After
        ' each failure the settings dialog opens with its exit option enabled, and the loop tries
        ' again.
        While Not NucleusApp.ConnectionOK
            If NucleusApp.AppConfig.DBInst <> "" Then
                Dim part = NucleusApp.AppConfig.DBInst.Split("|"c)
                If part.Length = 2 Then DBOK = NucleusApp.DBConnect(part(0), part(1), "NucleusUser", "<db-password>")
            Else
                DBOK = NucleusApp.DBConnect(NucleusApp.AppConfig.DBCEVer, NucleusApp.AppConfig.DBFile, "<db-password>")
            End If
            If DBOK Then
                NucleusApplication.ShowDesktopAlert("Az adatbáziskapcsolat létrejött.", NucleusApplication.AlertImage.Information, CType(5, DevComponents.DotNetBar.Controls.eDesktopAlertColor))
                MainMenu.SetStatus("DBCN", Color.LimeGreen)
                NucleusApp.ConnectionOK = True
            Else
                NucleusApplication.ShowDesktopAlert("Az adatbáziskapcsolat nem jött létre! Ellenőrizze a beállításokat!", NucleusApplication.AlertImage.Err, CType(10, DevComponents.DotNetBar.Controls.eDesktopAlertColor))
                MainMenu.SetStatus("DBCN", Color.Red)
                NucleusApp.ConnectionOK = False
                Using cfg As New BeallitasokGP
                    cfg.EnableExit()
                    cfg.ShowDialog()
                End Using
            End If
        End While

        Threading.Thread.Sleep(3000)
        ' Checks the database schema for the GP front end; a database that fails validation ends
        ' startup.
        If Not NucleusApp.ValidateDB(NucleusApplication.FE.GP) Then NucleusApplication.JumpOut(MainMenu)

        ' The GUID is fetched before LogInit so the "Startup" entry and all later log lines belong
        ' to this session.
        NucleusApp.GUID = NucleusApp.GetGUID("GP", -1)
        NucleusApp.LogInit()
        NucleusApp.LogLog("Startup")

        If Not CB.IsDisposed Then CB.SetProgress("Licensz ellenőrzése...")
        Application.DoEvents()

        ' Praxis data is loaded before CheckLicence, which runs against the open database. A
        ' rejected key is cleared, so the missing-key block below handles it like an absent one.
        If NucleusApp.AppConfig.LicKey <> "" Then
            NucleusApp.LoadPraxisData(True, OrvosAdatok, Asszisztens, True)
            If Not NucleusApp.CheckLicence(NucleusApp.AppConfig.LicKey) Then NucleusApp.AppConfig.LicKey = ""
        End If

        If Not CB.IsDisposed Then CB.SetProgress("Programfrissítések keresése...")
        Application.DoEvents()

        NewVersion = AutoUpdate.CheckUpdateWebSite(My.Resources.Resources.WebResources)
        If NewVersion Then
            MainMenu.SetStatus("INET", Color.LimeGreen)
            ' Only providers whose identifier appears in the TestUsers resource get the early
            ' update run with True. Everyone else gets AutUpdateStarter(False) later in the online
            ' block.
            If NucleusApp.SzolgaltatoAdatok.Azonosito IsNot Nothing Then
                If My.Resources.Resources.TestUsers.Contains(NucleusApp.SzolgaltatoAdatok.Azonosito) Then
                    AutUpdateStarter(True)
                End If
            End If
        Else
            MainMenu.SetStatus("INET", Color.Red)
            NucleusApplication.ShowDesktopAlert("Az automatikus frissítések web helye nem érhető el. Lehet, hogy nincs internet kapcsolata.", NucleusApplication.AlertImage.Err, CType(10, DevComponents.DotNetBar.Controls.eDesktopAlertColor))
        End If

        MainMenu.BringToFront()

        ' With no usable key, the settings dialog opens. If the key is still empty afterwards,
        ' startup ends. Otherwise praxis data is reloaded and the new key is checked; a second
        ' rejection clears the key, shows an error and ends startup.
        If NucleusApp.AppConfig.LicKey = "" Then
            Using cfg As New BeallitasokGP
                cfg.ShowDialogMsg("A szoftver licenszkulcs még nincs hozzárendelve a telepítéshez, vagy a hozzárendelt kulcs a megnyitott adatbázishoz nem használható. A konfigurációs ablakban állítsa be a licenszinformációkat!")
            End Using
            If NucleusApp.AppConfig.LicKey = "" Then NucleusApplication.JumpOut(MainMenu)
            NucleusApp.LoadPraxisData(True, OrvosAdatok, Asszisztens, True)
            If Not NucleusApp.CheckLicence(NucleusApp.AppConfig.LicKey) Then
                NucleusApp.AppConfig.LicKey = ""
                MsgBox("Az érvényben lévő licenszfájl a megnyitott adatbázishoz nem használható", vbCritical, "Licenszfájl hiba")
                NucleusApplication.JumpOut(MainMenu)
            End If
        End If

        NucleusApp.Restricted = NucleusApp.DBConn.GetConfigTrue("Restricted")

        Dim NTPdrift As Integer
        ' Clock checks run only when the update website was reachable. NTPdrift is in
        ' milliseconds: a drift of -420000 gives an absolute value of 420000, which is at least
        ' 300000, so the status turns red. If CheckTime returns false, the CLCK status is left
        ' unchanged.
        If NewVersion Then
            If Not CB.IsDisposed Then CB.SetProgress("Rendszeridő ellenőrzése publikus időszerverekkel ...")
            Dim NTPcl As New telroZo.Nucleus.Common.NTP.Client("time.google.com")
            If NTPcl.CheckTime(NTPdrift) Then
                If Math.Abs(NTPdrift) < 300000 Then
                    ' max "drift" 5 min = 300000 "millisec" 
                    MainMenu.SetStatus("CLCK", Color.LimeGreen)
                Else
                    MainMenu.SetStatus("CLCK", Color.Red)
                    NucleusApplication.ShowDesktopAlert("A rendszeridő nem pontos. Állítsa be a számítógép óráját!", NucleusApplication.AlertImage.Err, CType(10, DevComponents.DotNetBar.Controls.eDesktopAlertColor))
                End If
            End If
            ' The local time is sent as a literal, and DateDiff returns the database server's
            ' offset from it in milliseconds.
            Dim DBTimeDiff As Integer = NucleusApp.DBConn.RunScalarQry($"SELECT DateDiff(ms,'{DateTime.Now:yyyy-MM-dd HH:mm:ss.ff}',Getdate())")
        End If

        MainMenu.CheckEszigApp()

        ' The connection is tested again just before login, after the slower network steps above.
        If Not NucleusApp.DBConn.TestConnection Then NucleusApplication.JumpOut(MainMenu)

        If Not CB.IsDisposed Then CB.SetProgress("Bejelentkezés a Nucleus rendszerbe ...")
        Application.DoEvents()

        Dim LF As New LoginForm
        ' Abort logs the typed user name and ends startup. On success, a provider chosen at login
        ' replaces the current identifier and clears Default. Praxis data is then reloaded so it
        ' matches that provider.
        If LF.ShowDialog() = DialogResult.Abort Then
            MsgBox("A bejelentkezés nem sikerült!", vbCritical, "Bejelentkezés")
            NucleusApp.LogLog($"Login failed: {LF.User}")
            LF.Dispose()
            NucleusApplication.JumpOut(MainMenu)
        Else
            NucleusApp.LogLog("Logged in")
            NucleusApp.LoggedInUser = New UserInfo(LF.AuthenticatedUser)
            If LF.Szolgaltato.Length > 0 Then
                If NucleusApp.SzolgaltatoAdatok.Azonosito <> LF.Szolgaltato Then
                    NucleusApp.SzolgaltatoAdatok.Azonosito = LF.Szolgaltato
                    NucleusApp.SzolgaltatoAdatok.Default = False
                End If
            End If

            NucleusApp.LoadPraxisData(True, OrvosAdatok, Asszisztens, True)
            LF.Dispose()

        End If

        Dim UserName As String = NucleusApp.LoggedInUser.ToString
        ' A leading "O" is removed before the password lookup, so "O123" is looked up as "123".
        If UserName.StartsWith("O") Then UserName = UserName.Substring(1)
        ' A result of zero or less forces the password-change dialog. The wait cursor is switched
        ' off while the dialog is open, and aborting it ends startup.
        If NucleusApplication.Security.UserHasPassword(UserName) <= 0 Then

            Dim PWC As New PwdChange(UserName)
            Application.UseWaitCursor = False
            If PWC.ShowDialog() = DialogResult.Abort Then
                MsgBox("A jelszó nélküli használat nem engedélyezett!", vbCritical, "Bejelentkezés")
                LF.Dispose()
                NucleusApplication.JumpOut(MainMenu)
            End If
            PWC.Dispose()
            Application.UseWaitCursor = True
        End If

        MainMenu.SetPraxisTitle(NucleusApp.SzolgaltatoAdatok.Nev & "  |  " & NucleusApp.SzolgaltatoAdatok.Azonosito, Color.Empty)
        ' Only user level 3 gets DCTRSEL enabled.
        If NucleusApp.LoggedInUser.UserLevel = 3 Then DCTRSEL.Enabled = True

        Dim sqlres As String = NucleusApp.DBConn.GetConfig("telroZoTask")
        ' The stored stamp is compared as a string against fixed-width digit thresholds, from
        ' newest to oldest. Each nested level runs its older upgrade first, then falls back out
        ' through every newer one. A stamp below every threshold runs Upgrade1 to Upgrade10 in
        ' order. A stamp below the second-lowest threshold but not the lowest runs Upgrade2 to
        ' Upgrade10. A stamp at or above the highest threshold runs none.
        If sqlres < "20211021" Then
            If Not CB.IsDisposed Then CB.SetProgress("Adatbázis frissítés...")
            If sqlres < "20210215" Then
                If sqlres < "20200925" Then
                    If sqlres < "20200625" Then
                        If sqlres < "20180525" Then
                            If sqlres < "20180325" Then
                                If sqlres < "20171020" Then
                                    If sqlres < "20170825" Then
                                        If sqlres < "20170725" Then
                                            If sqlres < "20170505" Then Upgrade1()
                                            Upgrade2()
                                        End If
                                        Upgrade3()
                                    End If
                                    Upgrade4()
                                End If
                                Upgrade5()
                            End If
                            Upgrade6()
                        End If
                        Upgrade7()
                    End If
                    Upgrade8()
                End If
                Upgrade9()
            End If
            Upgrade10()

        End If

        Dim UpdateMessages As String = Nothing
        ' The online block is skipped in demo mode as well as when the update site is unreachable.
        ' The message XML is fetched once and searched twice.
        If NewVersion AndAlso Not NucleusApp.DemoMode Then
            If Not CB.IsDisposed Then CB.SetProgress("Programfrissítések keresése ...")
            Application.DoEvents()

            AutUpdateStarter(False)
            Dim RemoteXml As String = Messages.GetRemoteXml(My.Resources.Resources.WebResources & "Update/Nucleus.GP.message.xml")
            Dim CurrentMessage As String = Messages.CheckForMessages(RemoteXml, "XXXXXXXXX")
            ' A generic message starting with "http" is kept as a URL and shown in a help window
            ' after the splash closes. Any other generic text gets two line breaks before the
            ' provider-specific message is appended.
            If CurrentMessage <> "" Then
                If CurrentMessage.StartsWith("http") Then
                    UpdateMessages = CurrentMessage
                    CurrentMessage = ""
                Else
                    CurrentMessage &= "<br/><br/>"
                End If
            End If
            CurrentMessage &= Messages.CheckForMessages(RemoteXml, NucleusApp.SzolgaltatoAdatok.Azonosito)
            If CurrentMessage <> "" Then NucleusApplication.ShowInfo("Szolgáltatói üzenet", CurrentMessage, Nothing)
            MainMenu.AddJogszItems(Messages.CheckForLinks(RemoteXml))
            If Not CB.IsDisposed Then CB.SetProgress("Gyógyszeradatbázis frissítéseinek keresése ...")
            Application.DoEvents()
            ' The drug database date is reread after the update dialog, so the stored Config value
            ' wins over the dialog's return value. "00000000" ends startup, but this check runs
            ' only in the online branch.
            NucleusApp.PuphaDBDate = NucleusApp.DBConn.RunScalarQry("SELECT ConfigString From Config WHERE ConfigPar='PUPHA_Dátum'")

            Dim DBFile As String = AutoUpdate.CheckForPUPHAUpdate(My.Resources.Resources.WebResources & "Update/Nucleus.GP.update.xml", "PUPHADB", NucleusApp.PuphaDBDate, Version)
            If DBFile <> "" Then
                Dim dbup As New DBUpdater
                NucleusApp.PuphaDBDate = dbup.ShowDialog(DBFile)
                dbup.Dispose()
            End If
            NucleusApp.PuphaDBDate = NucleusApp.DBConn.RunScalarQry("SELECT ConfigString From Config WHERE ConfigPar='PUPHA_Dátum'")
            If NucleusApp.PuphaDBDate = "00000000" Then
                MsgBox("A gyógyszer adatbázis nem létezik vagy elavult!" & vbCrLf &
                       "A gyógyszertörzs frissítése nélkül nem használhatja a programot.", vbCritical, "Hibás gyógyszer adatbázis")
                NucleusApplication.JumpOut(MainMenu)
            End If

            If Not CB.IsDisposed Then CB.SetProgress("Törzsadat frissítések keresése ...")
            Application.DoEvents()
            ' The GYFINT config value is the current master-data version passed to the update
            ' check. An empty file name means no update is offered.
            Dim INTVer As String = NucleusApp.DBConn.RunScalarQry("SELECT ConfigString From Config WHERE ConfigPar='GYFINT'")
            Dim INTFile As String = AutoUpdate.CheckForINTUpdate(My.Resources.Resources.WebResources & "Update/Nucleus.GP.update.xml", "INTDB", INTVer, Version)
            If INTFile <> "" Then
                Dim intup As New DBUpdater
                intup.ShowDialog("INT", INTFile)
                intup.Dispose()
            End If
        Else
            NucleusApp.PuphaDBDate = NucleusApp.DBConn.RunScalarQry("SELECT ConfigString From Config WHERE ConfigPar='PUPHA_Dátum'")
        End If

        ' CheckDBVer runs only after the upgrade chain and the data updates have finished.
        CheckDBVer()

        ' An empty MaintLevel counts as 0, and a non-numeric value makes CDbl throw. Below 4,
        ' Maintenance1 runs first. Maintenance2, the indicator refresh, runs at every start, so
        ' that results recorded since the last start count.
        Dim MaintLevelStr As String = NucleusApp.DBConn.GetConfig("MaintLevel")
        If MaintLevelStr.Length = 0 Then MaintLevelStr = "0"
        Dim MaintLevel As Double = CDbl(MaintLevelStr)
        If MaintLevel < 5 Then
            If MaintLevel < 4 Then
                If Not CB.IsDisposed Then CB.SetProgress("Adakarbantartások ...")
                Maintenance1()
            End If
        End If
        If Not CB.IsDisposed Then CB.SetProgress("Indikátorok frissítése ...")
        Maintenance2()

        ' Both credential pairs are looked up for the logged-in user's praxis. The OJOTE pair is
        ' passed to InitTAJCheck further down.
        Dim Creds As Tuple(Of String, String) = NucleusApplication.Security.GetCredentials("OJOTE", NucleusApp.LoggedInUser.Praxis)
        OJOTEUser = Creds.Item1 : OJOTEPwd = Creds.Item2

        Creds = NucleusApplication.Security.GetCredentials("eJelentes", NucleusApp.LoggedInUser.Praxis)
        EJELUser = Creds.Item1 : EJELPwd = Creds.Item2

        Dim WorkPlaceCodeStr As String = TryCast(NucleusApp.DBConn.RunScalarQry("SELECT ConfigString FROM Config WHERE ConfigPar='WorkPlaceCode'"), String)
        ' Only the first character is kept, so "ABC" stores 'A'. A null or non-string result fails
        ' the TryCast and is skipped.
        If Not String.IsNullOrEmpty(WorkPlaceCodeStr) Then NucleusApp.AppConfig.Workplacecode = WorkPlaceCodeStr(0)

        ' The header resource for VLapHDR depends on whether the praxis is a child praxis.
        NucleusApp.ResMgr.AddPanel("VLapHDR", 1, IIf(NucleusApp.IsChildPraxis, My.Resources.Resources.VKartHDRGY, My.Resources.Resources.VKartHDRFV), NucleusApp.GUI.Colors)
        NucleusApp.ResMgr.AddPanel("MLHDR", 1, My.Resources.Resources.MLHDR, NucleusApp.GUI.Colors)

        If Not CB.IsDisposed Then CB.SetProgress("Dokumentum-arhívum fájlok inicializálása ...")
        Application.DoEvents()

        NucleusApp.NetServerURL = NucleusApp.DBConn.GetConfig("NucleusNetURL")
        NucleusApp.SetArchiveFile()

        ' MBarLayout is passed as a Boolean that is true only when it equals 1.
        MainMenu.SetLayout(NucleusApp.GUI.MBarX, NucleusApp.GUI.MBarY, NucleusApp.GUI.MBarLayout = 1)
        MainMenu.BarStyle = NucleusApp.GUI.MenuStyle
        MainMenu.BringToFront()

        ' The TAJ check starts with the OJOTE credentials and the current TAJELL_OFF state. Checks
        ' left unfinished by an earlier session are then resumed.
        NucleusApp.InitTAJCheck(NucleusApp.LoggedInUser.Praxis, OJOTEUser, OJOTEPwd, TAJELL_OFF.Checked, AddressOf TAJCheckConsole.TAJCheckCallBack, AddressOf EletutCallBack)
        NucleusApp.AppForms.TAJKonzol.ContinueNotFinishedTAJcheck()

        PraxisCalendar.ProcessCalendarStatus()

        Dim NucNETConfig = New NucleusApplication.ConfigPar("NucleusNETEnabled")
        ' NucleusNET starts only when the config string is exactly "true", its version is
        ' positive, and its Resource matches this computer's name. This limits it to the one
        ' designated machine.
        If NucNETConfig.ConfigString = "true" Then
            If NucNETConfig.Version > 0 Then
                If SystemInformation.ComputerName = NucNETConfig.Resource Then
                    NucleusApp.InitNucleusNet(NucNETConfig.Version, NucleusApp.DBConn.GetConfigTrue("NucleusNETUseSSL"), AddressOf NucleusNetCallBack)
                    NUCNET.Enabled = True
                End If
            End If
        End If

        If NucleusApp.DBConn.GetConfig("WebRendeloNev") <> "" Then
            NUCWEB.Enabled = True
        End If

        If NucleusApp.DBConn.GetConfig("MainSystem") <> "" Then
            SYNC.Enabled = True
        End If

        CommEnabled = NucleusApp.DBConn.GetConfigTrue("NucleusCOMMEnabled")
        If CommEnabled Then NUCKOMM.Enabled = True

        eMedWorkSEnabled = NucleusApp.DBConn.GetConfigTrue("eMedWorkSEnabled")
        ' With more than one eMedWorksConf row, each resource gets its own sub-button, named and
        ' captioned by the resource, all sharing one handler. With zero or one row, the handler
        ' goes on EMEDW itself.
        If eMedWorkSEnabled Then
            EMEDW.Enabled = True
            Dim ResList As List(Of String) = NucleusApp.DBConn.RunSqlToList("SELECT ResourceName FROM Config WHERE ConfigPar LIKE 'eMedWorksConf%'")
            If ResList.Count > 1 Then
                For Each ResourceName As String In ResList
                    Dim EmW As New DevComponents.DotNetBar.ButtonItem(ResourceName, ResourceName)
                    AddHandler EmW.Click, AddressOf OpenEmedWorksDialog
                    EMEDW.SubItems.Add(EmW)
                Next
            Else
                AddHandler EMEDW.Click, AddressOf OpenEmedWorksDialog
            End If
        End If

        Dim LaborKeres = New CDM.ESD.FESD_LaborKeres("id")
        LaborKeres.CreateXML()

        UpdateBackupInfo()

        ' Uses the logged-in user's doctor name, or the praxis doctor's name when that is empty.
        NucleusApp.LoadUserPars(IIf(String.IsNullOrEmpty(NucleusApp.LoggedInUser.OrvosInfo.Nev), OrvosAdatok.Nev, NucleusApp.LoggedInUser.OrvosInfo.Nev), "GP")
        Dim ipval As Integer
        ' DefCalSlot is overwritten only when the stored value parses as an integer.
        If Integer.TryParse(NucleusApp.DBConn.GetConfig("DefCalSlot"), ipval) Then NucleusApp.AppConfig.DefCalSlot = ipval

        EESZTInit()

        NucleusApp.Kezipatika = NucleusApp.DBConn.GetConfig("KezipatikaAzon")
        MainMenu.SetMessageStatus(0, 0, 0, Color.Empty)

        If NucleusApp.LoggedInUser.UserLevel = 3 Then MainMenu.SetNoverInfo(NucleusApp.LoggedInUser.Nev, "-")

        ' DirectCast needs the scalar to come back as a boxed Integer. Fewer than 10 EETL rows
        ' triggers the warning.
        Dim ETLcount As Integer = DirectCast(NucleusApp.DBConn.RunScalarQry("SELECT Count(1) FROM EETL"), Integer)
        If ETLcount < 10 Then
            NucleusApplication.ShowWarrning("EESZT nincs használatban",
                                            "Fontos figyelmeztetés!<br/><br/>" &
                                            "Az EESZT rendszerhez történő csatlakozás 2017.11.01.-től kötelező. Ha segítségre van szüksége az EESZT csatlakozáshoz, kérjük lépjen kapcsolatba az EESZT Helpdesk-el vagy a telroZo Services Kft. Ügyfélszolgálatával!", Nothing)
        End If

        NucleusApp.AppForms.BetegKereso = New Betegkereso

        Dim Args As String() = Environment.GetCommandLineArgs
        Dim ShowRelNote As Boolean = False
        If Args.Length > 0 Then
            For Each Arg As String In Args
                ' Only an exact, case-sensitive "/showrelnotes" argument sets the flag.
                If Arg = "/showrelnotes" Then ShowRelNote = True
            Next
        End If

        ' The splash screen is closed before release notes, update messages and background
        ' services appear.
        If Not CB.IsDisposed Then
            CB.Close()
            CB.Dispose()
        End If

        If ShowRelNote Then NucleusApp.ShowHelp(True, My.Resources.Resources.OnlineDocs & Version.Replace(".", "-"), "Változások a Nucleus GP programban", Version, False)

        CloudLog.SendLogin("GP", Version, NucleusApp.GUID)
        Application.UseWaitCursor = False
        If UpdateMessages IsNot Nothing Then NucleusApp.ShowHelp(False, UpdateMessages, "Nucleus információk", "", False)
        MainMenu.StartWatchDog()
        MainMenu.AddRSSFeed(15, "Nucleus GP", "http://www.news.example/category/gpch/feed/")
        NucleusApp.TWInitialize(MainMenu)
        NucleusApp.InitializeCognitiveFunctions()
        NucleusApp.EDOCEnabled = True
        NucleusApp.EGYSEEnabled = True
        ' COVID functions depend on ProgramOptions containing "C".
        CovidFunctionsEnabled = NucleusApp.ProgramOptions.Contains("C")

        NucleusApplication.SetStatsLogging(EESZTService.STATS)

    End Sub

    ''' <summary>
    ''' The date five days before today is formatted as "yyyy.MM.dd" and compared as a string with
    ''' the stored LastBackup text. If the formatted limit sorts after the stored value, the backup
    ''' label turns red.
    ''' </summary>
    Friend Sub UpdateBackupInfo()
        Dim LastBackup As String = NucleusApp.DBConn.GetConfig("LastBackup")
        Dim C As Color
        Dim Limit As Date = Today
        Limit = Limit.AddDays(-5)
        If Limit.ToString("yyyy.MM.dd") > NucleusApp.DBConn.GetConfig("LastBackup") Then
            C = Color.Red
        Else
            C = Color.Empty
        End If
        MainMenu.SetLastBackup(LastBackup, C)
    End Sub

    ''' <summary>
    ''' sender is passed to F1Lists as both of its first two arguments.
    ''' </summary>
    Friend Sub F1CallBack(sender As Object, e As EventArgs)
        F1Lists(sender, sender, e)
    End Sub


    ''' <summary>
    ''' Shows the template picker and dispatches on the chosen key. Boritek opens the envelope
    ''' dialog. GyKivIg picks a patient and prints, returning before the common patient check.
    ''' Kikero skips patient selection, so BetegID stays 1. Any other key picks a patient, and an ID
    ''' of zero or less stops. Keys starting with "rtf_" go to NewRtfDoc; the rest go to NewReport
    ''' with the template's number.
    ''' </summary>
    Private Sub UjIrat()
        Dim sel As New TreeViewDlg("Iratminták", "<b>Válasszon az iratminták közül:</b>", New Size(540, 540), "nedReport','RTFDoc", False, False)
        Dim DocParams As Tuple(Of String, Integer) = sel.ShowDlg()
        Dim BetegID As Long = 1
        sel.Dispose()
        If DocParams Is Nothing Then Exit Sub

        If DocParams.Item1 = "Boritek" Then
            Dim BN As New BoritekNyomt(-1)
            BN.ShowDialog()
            BN.Dispose()
            Exit Sub
        End If

        If DocParams.Item1 = "GyKivIg" Then
            BetegID = NucleusApp.AppForms.BetegKereso.ShowDlg(False)
            PrintGyKivEng(BetegID)
            Exit Sub
        End If

        If DocParams.Item1 = "" Then Exit Sub

        If DocParams.Item1 <> "Kikero" Then
            BetegID = NucleusApp.AppForms.BetegKereso.ShowDlg(False)
        End If

        If BetegID <= 0 Then Exit Sub

        If DocParams.Item1 = "BiankoRcpt" Then
            PrintBiankoRecept(BetegID)
            Exit Sub
        End If

        If DocParams.Item1.StartsWith("rtf_") Then
            NewRtfDoc(BetegID, DocParams.Item1, DocParams.Item2, False, Nothing)
        Else
            NewReport(BetegID, DocParams.Item1, DocParams.Item2, False, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when no TAJ console exists; otherwise shows it and brings it to the front.
    ''' </summary>
    Private Sub TAJCheckStatus_Click(sender As Object, e As EventArgs)
        If NucleusApp.AppForms.TAJKonzol IsNot Nothing Then
            NucleusApp.AppForms.TAJKonzol.Show()
            NucleusApp.AppForms.TAJKonzol.BringToFront()
        End If
    End Sub

    Private Sub TAJELL_OFF_Click(sender As Object, e As EventArgs)
        ' The checkmark always flips. The suspension call reaches the console only when one
        ' exists.
        TAJELL_OFF.Checked = Not TAJELL_OFF.Checked
        NucleusApp.AppForms.TAJKonzol?.SuspendTAJCheck(TAJELL_OFF.Checked)
    End Sub

    Private Sub MainMenu_VerzioinfoClicked(sender As Object, e As EventArgs)
        Dim Version As String = My.Application.Info.Version.ToString
        ' Builds the same release-notes URL as the "/showrelnotes" startup path.
        NucleusApp.ShowHelp(True, My.Resources.Resources.OnlineDocs & Version.Replace(".", "-"), "Változások a Nucleus GP programban", Version, False)
    End Sub

    Private Sub MainMenu_OnLineHelpClicked(sender As Object, e As EventArgs)
        NucleusApp.ShowHelp(True, My.Resources.Resources.OnlineDocs, "Nucleus felhasználói segédlet", "On-line segítség", False)
    End Sub

    Private Sub DIAGON_Click(sender As Object, e As EventArgs)
        Dim DiagonLabDlg As New DiagonLabor
        DiagonLabDlg.ShowDialog()
        DiagonLabDlg.Dispose()
    End Sub

    Private Sub NucleusNET_Click(sender As Object, e As EventArgs)
        If NucleusApp.AppForms.NetKonzol IsNot Nothing Then
            NucleusApp.AppForms.NetKonzol.Show()
            NucleusApp.AppForms.NetKonzol.BringToFront()
        End If
    End Sub

End Class
