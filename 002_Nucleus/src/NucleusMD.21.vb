' Runs the startup sequence once the main menu form has loaded. It reads the local configuration
' and connects to the database, retrying through the settings dialog until a connection succeeds.
' It then validates the database and licence, looks for program and data updates when the update
' site answers, applies staged database upgrades, authenticates the user, and configures menus,
' options and services from Config values. Each stage reports progress to the splash screen and to
' status lights on MainMenu, and a failing stage hands control to NucleusApplication.JumpOut.
' Later stages read state that earlier ones set on NucleusApp, such as DBConn, LoggedInUser and
' ProgramOptions, so the order of the steps matters.
#Region "Imports"
Imports System.Data.SqlClient
Imports Nucleus.Constants
Imports telroZo.Nucleus

Imports System.Xml
Imports System.IO
Imports Nucleus.Extensions
Imports System.Windows.Forms
Imports System.Drawing
Imports telroZo.Nucleus.Common.AutoUpdate
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.EESZT
Imports telroZo.Nucleus.EESZT.Security
Imports System.Threading
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus.nedRecept
Imports telroZo.Common
Imports DevComponents.DotNetBar.Controls

#End Region

Partial Public Class NucleusMD

#Region "Loged in event handler"
#Region "Constructor"

    ''' <summary>
    ''' Drives the whole startup while MainMenu stays hidden and the wait cursor is on. The cursor
    ''' is switched off only around the login dialogs and once configuration is finished.
    ''' </summary>
    Private Sub MainMenu_FormLoaded(sender As Object, e As EventArgs)
        Dim TimeDiff As Integer
        Dim ConnectionOK As Boolean = False
        Dim E2Online As Boolean
        ' Captured once and reused later for the release-notes link and the cloud login report.
        Dim BinVer As String = My.Application.Info.Version.ToString
        Dim SPScreen = SplashScreen

        MainMenu.Visible = False

        NucleusApp.ExtCallBackHandler = AddressOf CallBack

        Application.UseWaitCursor = True
        MainMenu.BringToFront()

        commonBinVersion = NucleusApplication.GetCommonBinVersion()

        NucleusApp.ReadConfig()
        NucleusApp.UpdatePrinterConfig()

        If Not SPScreen.IsDisposed Then SPScreen.SetProgress("Csatlakozás az adatbázishoz ...")
        Application.DoEvents()

        ' Empty DBFile and DBInst mean no database is configured. The settings dialog is shown
        ' once and the config is re-read; the identical test just below then decides whether
        ' startup can go on.
        If NucleusApp.AppConfig.DBFile = "" And NucleusApp.AppConfig.DBInst = "" Then
            'Alapwerte beállítása
            Using BeallForm = New BeallitasokMD()
                BeallForm.ShowDialogMsg("A program most lett először elíndítva ezen a gépen. A következő ablakban kérem adja meg az általános alapadatokat!")
            End Using
            NucleusApp.ReadConfig()
        End If
        If NucleusApp.AppConfig.DBFile = "" And NucleusApp.AppConfig.DBInst = "" Then
            NucleusApplication.JumpOut(MainMenu)
        End If

        'megnyitás
        Do While Not NucleusApp.ConnectionOK
            ' The loop ends only when NucleusApp.ConnectionOK becomes True. Each failure opens the
            ' settings dialog with exit enabled and then tries again with whatever AppConfig holds
            ' afterwards.
            If NucleusApp.AppConfig.DBInst <> "" Then
                ' DBInst must split into exactly two parts: "A|B" passes A and B to DBConnect. Any
                ' other count skips the attempt, so ConnectionOK stays False and the settings
                ' dialog opens.
                Dim sPars() As String = NucleusApp.AppConfig.DBInst.Split("|")
                If sPars.Length = 2 Then ConnectionOK = NucleusApp.DBConnect(sPars(0), sPars(1), "NucleusMDUser", "DB_PASSWORD_PLACEHOLDER")
            Else
                ' Without an instance setting, the file-based database named by DBFile is opened
                ' with the DBCEVer value.
                ConnectionOK = NucleusApp.DBConnect(NucleusApp.AppConfig.DBCEVer, NucleusApp.AppConfig.DBFile, "DB_PASSWORD_PLACEHOLDER")
            End If

            If ConnectionOK Then
                NucleusApplication.ShowDesktopAlert("Az adatbáziskapcsolat létrejött.", NucleusApplication.AlertImage.Browser, eDesktopAlertColor.Green)
                MainMenu.SetStatus("DBCN", Color.LimeGreen)
                NucleusApp.ConnectionOK = True
            Else
                NucleusApplication.ShowDesktopAlert("Az adatbáziskapcsolat nem jött létre! Ellenőrizze a beállításokat!", NucleusApplication.AlertImage.Warning, eDesktopAlertColor.DarkOrange)
                MainMenu.SetStatus("DBCN", Color.Red)
                NucleusApp.ConnectionOK = False
                Using BeallForm = New BeallitasokMD()
                    BeallForm.EnableExit()
                    BeallForm.ShowDialog()
                End Using
            End If
        Loop

        System.Threading.Thread.Sleep(3000)

        If Not NucleusApp.ValidateDB(NucleusApplication.FE.Community) Then NucleusApplication.JumpOut(MainMenu)

        NucleusApp.GUID = NucleusApp.GetGUID("MD", -1)
        NucleusApp.LogInit()
        NucleusApp.LogLog("Startup")

        NucleusApp.UseACLs = NucleusApp.DBConn.GetConfigTrue("UseACLs")

        If Not SPScreen.IsDisposed Then SPScreen.SetProgress("Licensz ellenőrzése...")
        Application.DoEvents()

        ' The early licence check runs only when a key is stored. Practice data is loaded first,
        ' and an invalid key is cleared so that the licence block further down reopens the
        ' settings dialog.
        If NucleusApp.AppConfig.LicKey <> "" Then

            NucleusApp.LoadPraxisData(False, OrvosAdatok, Asszisztens, True)
            If Not NucleusApp.CheckLicence(NucleusApp.AppConfig.LicKey) Then
                NucleusApp.AppConfig.LicKey = ""
            End If
        End If

        If Not SPScreen.IsDisposed Then SPScreen.SetProgress("Programfrissítések keresése...")
        Application.DoEvents()

        ' This one result gates the clock check, the program and data updates and the provider
        ' messages. When offline, only the drug database date is read, in the Else branch further
        ' down.
        E2Online = telroZo.Nucleus.Common.AutoUpdate.CheckUpdateWebSite(My.Resources.WebResources)

        If E2Online Then
            MainMenu.SetStatus("INET", Color.LimeGreen)
        Else
            MainMenu.SetStatus("INET", Color.Red)
            NucleusApplication.ShowDesktopAlert("Az automatikus frissítések web helye nem érhető el. Lehet, hogy nincs internet kapcsolata.", NucleusApplication.AlertImage.Warning, eDesktopAlertColor.DarkOrange)
        End If
        MainMenu.BringToFront()

        'Licenszkulcs ellenőrzése
        If NucleusApp.AppConfig.LicKey = "" Then
            ' The settings dialog is offered once. If the key is still empty, startup jumps out;
            ' otherwise practice data is reloaded and the new key is checked, and a failure shows
            ' a message and jumps out.
            Using BeallForm = New BeallitasokMD()
                BeallForm.ShowDialogMsg("A szoftver licenszkulcs még nincs hozzárendelve a telepítéshez, vagy a hozzárendelt kulcs a megnyitott adatbázishoz nem használható. A konfigurációs ablakban állítsa be a licenszinformációkat!")
            End Using

            'csak egyszer próbáljunk meg kilépni
            If NucleusApp.AppConfig.LicKey = "" Then
                NucleusApplication.JumpOut(MainMenu)
            End If

            NucleusApp.LoadPraxisData(False, OrvosAdatok, Asszisztens, True)
            If Not NucleusApp.CheckLicence(NucleusApp.AppConfig.LicKey) Then
                NucleusApp.AppConfig.LicKey = ""
                MsgBox("Az érvényben lévő licenszfájl a megnyitott adatbázishoz nem használható", MsgBoxStyle.Critical, "Licenszfájl hiba")
                NucleusApplication.JumpOut(MainMenu)
            End If
        End If

        NucleusApp.Restricted = NucleusApp.DBConn.GetConfigTrue("Restricted")

        'rendszeridő ellenőrzés
        If E2Online Then
            If Not SPScreen.IsDisposed Then SPScreen.SetProgress("Rendszeridő ellenőrzése publikus időszerverekkel ...")
            Dim NTPClient As New telroZo.Nucleus.Common.NTP.Client("time.google.com")
            If NTPClient.CheckTime(TimeDiff) Then
                ' The threshold is 300 * 1000 = 300000 in the units CheckTime returns: a
                ' difference of -299999 gives a green light, while 300000 turns it red and raises
                ' an alert.
                If Math.Abs(TimeDiff) < 300 * 1000 Then
                    MainMenu.SetStatus("CLCK", Color.LimeGreen)
                Else
                    MainMenu.SetStatus("CLCK", Color.Red)
                    NucleusApplication.ShowDesktopAlert("A rendszeridő nem pontos. Állítsa be a számítógép óráját!", NucleusApplication.AlertImage.Warning, eDesktopAlertColor.DarkOrange)
                End If
            End If

            Dim timeDiffServer As Integer = NucleusApp.DBConn.RunScalarQry($"SELECT DateDiff(ms,'{Date.Now:yyyy-MM-dd HH:mm:ss.ff}',Getdate())")
        End If

        If Not NucleusApp.DBConn.TestConnection() Then NucleusApplication.JumpOut(MainMenu)

        Dim currNeedITTAsk As String = NucleusApp.DBConn.GetConfig("telroZoTask")

        ' The telroZo version marker is compared as a yyyyMMdd string, so text order matches date
        ' order. Upgrades are cumulative and run oldest first: a stored "20200701" fails only the
        ' "20200625" test, so Upgrade4, Upgrade5 and Upgrade6 run in that order.
        If currNeedITTAsk < "20240915" Then
            If Not SPScreen.IsDisposed Then SPScreen.SetProgress("Adatbázis frissítés...")
            If currNeedITTAsk < "20211021" Then
                If currNeedITTAsk < "20200925" Then
                    If currNeedITTAsk < "20200625" Then
                        If currNeedITTAsk < "20180125" Then
                            If currNeedITTAsk < "20180125" Then
                                Upgrade1()
                            End If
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

        If E2Online Then
            If Not SPScreen.IsDisposed Then SPScreen.SetProgress("Programfrissítések keresése ...")
            Application.DoEvents()
            AutUpdateStarter(False, NucleusApp.DBConn.GetConfig("UpdtPath"))
            ' A single remote XML document supplies the general messages, the provider-specific
            ' messages and the menu links.
            Dim Messages = telroZo.Nucleus.Common.Messages.GetRemoteXml($"{My.Resources.WebResources}Update/Nucleus.MD.message.xml")
            Dim MsgStr As String = telroZo.Nucleus.Common.Messages.CheckForMessages(Messages, "XXXXXXXXX")
            If MsgStr <> "" Then
                ' A general message that starts with "http" is dropped. Any other message gets a
                ' blank-line separator so the provider text that follows starts on its own
                ' paragraph.
                If MsgStr.StartsWith("http") Then
                    MsgStr = ""
                Else
                    MsgStr &= "<br/><br/>"
                End If
            End If
            ' Provider messages are appended after the general ones: "A" and "B" become
            ' "A<br/><br/>B". The info box appears only when the combined text is not empty.
            MsgStr &= telroZo.Nucleus.Common.Messages.CheckForMessages(Messages, NucleusApp.SzolgaltatoAdatok.Azonosito)
            If MsgStr <> "" Then NucleusApplication.ShowInfo("Szolgáltatói üzenet", MsgStr, Nothing)
            ' Links from the same document become extra items on MainMenu.
            MainMenu.AddJogszItems(telroZo.Nucleus.Common.Messages.CheckForLinks(Messages))

            If Not SPScreen.IsDisposed Then SPScreen.SetProgress("Gyógyszeradatbázis frissítéseinek keresése ...")
            Application.DoEvents()

            NucleusApp.PuphaDBDate = NucleusApp.DBConn.RunScalarQry("SELECT ConfigString From Config WHERE ConfigPar='PUPHA_Dátum'")

            Dim puphaUpdate As String = telroZo.Nucleus.Common.AutoUpdate.CheckForPUPHAUpdate($"{My.Resources.WebResources}Update/Nucleus.MD.update.xml", "PUPHADB", NucleusApp.PuphaDBDate, My.Application.Info.Version.ToString)
            If puphaUpdate <> "" Then
                'update gyógyszer katalógus
                Using DBUp As New telroZo.Nucleus.Common.DBUpdater
                    NucleusApp.PuphaDBDate = DBUp.ShowDialog(puphaUpdate)
                End Using
            End If
            'Check success
            NucleusApp.PuphaDBDate = NucleusApp.DBConn.RunScalarQry(
                "SELECT ConfigString From Config WHERE ConfigPar='PUPHA_Dátum'")

            ' The date is re-read from Config after the updater dialog, so the stored value, not
            ' the dialog's return, decides this check. A value of "00000000" stops startup.
            If NucleusApp.PuphaDBDate = "00000000" Then
                MsgBox("A gyógyszer adatbázis nem létezik vagy elavult!" & vbNewLine &
                "A gyógyszertörzs frissítése nélkül nem használhatja a programot.", MsgBoxStyle.Critical, "Hibás gyógyszer adatbázis")
                NucleusApplication.JumpOut(MainMenu)
            End If

            If Not SPScreen.IsDisposed Then SPScreen.SetProgress("Törzsadat frissítések keresése ...")
            Application.DoEvents()
            Dim CurrInt As String = NucleusApp.DBConn.RunScalarQry("SELECT ConfigString From Config WHERE ConfigPar='GYFINT'")
            ' The reference-data update follows the same pattern as the drug database, but nothing
            ' re-checks the result afterwards.
            Dim IntUpdt As String = telroZo.Nucleus.Common.AutoUpdate.CheckForINTUpdate($"{My.Resources.WebResources}Update/Nucleus.MD.update.xml", "INTDB", CurrInt, My.Application.Info.Version.ToString)

            If IntUpdt <> "" Then
                'update
                Using DBUp As New telroZo.Nucleus.Common.DBUpdater
                    DBUp.ShowDialog("INT", IntUpdt)
                End Using
            End If
        Else
            ' When offline, the drug database date is still loaded for later use, but the
            ' "00000000" check is not applied.
            NucleusApp.PuphaDBDate = NucleusApp.DBConn.RunScalarQry("SELECT ConfigString From Config WHERE ConfigPar='PUPHA_Dátum'")
        End If

        CheckDBVer()

        If Not SPScreen.IsDisposed Then SPScreen.SetProgress("Adakarbantartások ...")
        DataConv()

        If Not SPScreen.IsDisposed Then SPScreen.SetProgress("Bejelentkezés ...")

        ' Login is required when ACLs are on, or when a Password row exists for "PecsetSzam -
        ' Nev". Single quotes are doubled for the SQL literal, so a name such as O'B becomes O''B.
        If NucleusApp.UseACLs OrElse NucleusApp.DBConn.RunScalarQry(
                $"SELECT Count(1) FROM Data WHERE RecordType='Password' AND RecordKey='{Replace(OrvosAdatok.PecsetSzam, "'", "''")} - {Replace(OrvosAdatok.Nev, "'", "''")}'") > 0 Then
            Application.UseWaitCursor = False
            Dim LoginScrn As New LoginForm
            If LoginScrn.ShowDialog = Windows.Forms.DialogResult.Abort Then
                MsgBox("A bejelentkezés nem sikerült!", MsgBoxStyle.Critical, "Bejelentkezés")
                NucleusApp.LogLog($"Login failed: {LoginScrn.User}")
                LoginScrn.Dispose()
                NucleusApplication.JumpOut(MainMenu)
            Else
                NucleusApp.LogLog($"Logged in")
                NucleusApp.LoggedInUser = New UserInfo(LoginScrn.AuthenticatedUser)
                If Not NucleusApp.UseACLs Then
                    ' Without ACLs, a level-3 user always gets exam sheet version 52; everyone
                    ' else gets the version stored in Config.
                    If NucleusApp.LoggedInUser.UserLevel = 3 Then
                        NucleusApp.VizsgLapVersion = 52
                    Else
                        NucleusApp.VizsgLapVersion = NucleusApp.DBConn.RunScalarQry($"SELECT Version FROM Config WHERE Configpar='VizsgalatiLap'")
                    End If
                Else
                    ' With ACLs, practice data is reloaded after login, and the version comes from
                    ' the Users row whose UserKod equals PecsetSzam.
                    NucleusApp.LoadPraxisData(False, OrvosAdatok, Asszisztens, True)
                    NucleusApp.VizsgLapVersion = NucleusApp.DBConn.RunScalarQry($"SELECT VizsgLapVersion FROM Users WHERE UserKod='{Replace(OrvosAdatok.PecsetSzam, "'", "''")}'")
                End If
                LoginScrn.Dispose()
            End If

            Dim pwdLogin As String = $"{NucleusApp.LoggedInUser.Azonosito} - {NucleusApp.LoggedInUser.Nev}"
            ' A leading "O" is removed from the key: "O12 - Name" becomes "12 - Name". This
            ' matches the key format of the earlier Password lookup.
            If pwdLogin.StartsWith("O") Then pwdLogin = pwdLogin.Substring(1)
            ' RunScalarQry gives Nothing when no Password row matches. Only then, and only if
            ' ForcePwd is set, must the user create a password; aborting ends startup.
            If NucleusApp.DBConn.RunScalarQry($"SELECT TOP(1) 1 FROM Data WHERE RecordType='Password' AND RecordKey='{Replace(pwdLogin, "'", "''")}'") Is Nothing AndAlso NucleusApp.DBConn.GetConfigTrue("ForcePwd") Then
                'first time 
                Dim passw As New telroZo.Nucleus.Common.PwdChange(pwdLogin)
                Dim Result As DialogResult = passw.ShowDialog()
                passw.Dispose()
                If Result = Windows.Forms.DialogResult.Abort Then
                    MsgBox("A jelszó nélküli használat nem engedélyezett!", MsgBoxStyle.Critical, "Bejelentkezés")
                    LoginScrn.Dispose()
                    NucleusApplication.JumpOut(MainMenu)
                End If
            End If
            Application.UseWaitCursor = True
        Else
            'Nincs felhasználó definiálva - OrvosAdatok az admin
            NucleusApp.LoggedInUser = New telroZo.Nucleus.Common.UserInfo(OrvosAdatok, True)
            ' With no users defined, the practice's doctor becomes the logged-in user, and the
            ' exam sheet version comes from Config.
            NucleusApp.VizsgLapVersion = NucleusApp.DBConn.RunScalarQry($"SELECT Version FROM Config WHERE Configpar='VizsgalatiLap'")
        End If

        If NucleusApp.LoggedInUser.UserLevel = 3 Then
            ' Level-3 users get the extra DCTRSEL menu item.
            MainMenu.AddNoverItems({DCTRSEL})
        End If

        'Hölgygyógyászati funkciók törlése
        If NucleusApp.IsFemina AndAlso NucleusApp.VizsgLapVersion <> 51 AndAlso NucleusApp.VizsgLapVersion <> 52 Then
            ' "u" has length 1. The Config lookup below is therefore skipped, and the extra
            ' options are not enabled, because they need a length above 1.
            NucleusApp.ProgramOptions = "u"
        End If

        If NucleusApp.ProgramOptions.Length = 0 Then NucleusApp.ProgramOptions = NucleusApp.DBConn.GetConfig("ProgramOptions")
        If NucleusApp.ProgramOptions.Length > 1 Then MainMenu.EnableMDExtraOptions(NucleusApp.ProgramOptions)
        ' The third character selects WLIdx, so "abc" yields 'c'.
        If NucleusApp.ProgramOptions.Length > 2 Then WLIdx = NucleusApp.ProgramOptions.Chars(2)

        ' The per-user prefix is added only after WLIdx has been read. WLIdx therefore comes from
        ' the unprefixed options, while ApplyCustomization receives the combined string.
        If NucleusApp.UseACLs Then NucleusApp.ProgramOptions = NucleusApp.DBConn.GetConfig($"USER_{NucleusApp.LoggedInUser.Azonosito}") & NucleusApp.ProgramOptions
#Disable Warning BC42016 ' Konverziós megfeleltetés String típusról Object típusra.
        ' Replace removes every "O", not just a leading one: "O1O2" gives "Lists12". The table is
        ' used as SzotarTable only if it exists.
        Dim azon = $"Lists{NucleusApp.LoggedInUser.Azonosito.Replace("O", "")}"
#Enable Warning BC42016 ' Konverziós megfeleltetés String típusról Object típusra.
        If NucleusApp.DBConn.IsTableExists(azon) Then NucleusApp.SzotarTable = azon

        Program.MD.MainMenu.ApplyCustomization(NucleusApp.ProgramOptions)

        Application.UseWaitCursor = False

        RendelesValtas(Nothing)
        If Not NucleusApp.DBConn Is Nothing Then
            Dim RecVersion As String = NucleusApp.DBConn.GetConfig("Recept formátum")
            ' A missing or non-integer "Recept formátum" value falls back to 2009.
            If String.IsNullOrEmpty(RecVersion) Then
                ReceptFormat = 2009
            Else
                If Not Integer.TryParse(RecVersion, ReceptFormat) Then ReceptFormat = 2009
            End If
        End If
        Dim wpCode As String = NucleusApp.DBConn.GetConfig("WorkPlaceCode")
        ' Only the first character of WorkPlaceCode is kept.
        If Not String.IsNullOrEmpty(wpCode) Then NucleusApp.AppConfig.Workplacecode = wpCode(0)

        NucleusApp.ResMgr.AddPanel("VLapHDR", 1, My.Resources.VKartHDR, NucleusApp.GUI.Colors)
        NucleusApp.UserOptions = NucleusApp.DBConn.GetConfig(OrvosAdatok.PecsetSzam)
        NucleusApp.IDPrinter = New NucleusApplication.ConfigPar("IDPrinter")
        NucleusApp.HL7 = New NucleusApplication.ConfigPar("HL7Lab")

        'TAJEllenőrzés
        DoTAJCheck = NucleusApp.DBConn.GetConfigTrue("TAJEll")

        ' When TAJ checking is on, it is initialised with the console and life-path callbacks, and
        ' any unfinished check resumes. Otherwise the OJOTE password flag is set and StartMDTajell
        ' runs instead.
        If DoTAJCheck Then
            NucleusApp.InitTAJCheck(0, "", "", TAJELL_OFF.Checked, AddressOf TAJCheckConsole.TAJCheckCallBack, AddressOf EletutCallBack)
            NucleusApp.AppForms.TAJKonzol.ContinueNotFinishedTAJcheck()
        Else
            TAJELL_PWD.Checked = TAJCheckConsole.SetOJOTEPwd(False)
            StartMDTajell()
        End If

        If Not SPScreen.IsDisposed Then SPScreen.SetProgress("Dokumentum-arhívum fájlok inicializálása ...")
        Application.DoEvents()

        ' Both the archive and the net server values are read before SetArchiveFile, which comes
        ' after them.
        OffLineArchive = NucleusApp.DBConn.GetConfig("OffLineArchive")
        NucleusApp.NetServerURL = NucleusApp.DBConn.GetConfig("NucleusNetURL")
        NucleusApp.SetArchiveFile()

        MainMenu.SetLayout(NucleusApp.GUI.MBarX, NucleusApp.GUI.MBarY, NucleusApp.GUI.MBarLayout = 1)

        MainMenu.BarStyle = NucleusApp.GUI.MenuStyle
        MainMenu.BringToFront()
        PraxisCalendar.ProcessCalendarStatus()

        Application.UseWaitCursor = False

        CommEnabled = NucleusApp.DBConn.GetConfigTrue("NucleusCOMMEnabled")
        If CommEnabled Then
            NUCKOMM.Enabled = True
        End If

        Dim LaborKeres As New EESZT.CDM.ESD.FESD_LaborKeres("id")
        LaborKeres.CreateXML()

        UpdateBackupInfo()

        'Panelek adatainak kitöltése

        NucleusApp.LoadUserPars(OrvosAdatok.Nev, "MD")
        NucleusApp.MainUnitID = NucleusApp.DBConn.GetConfig("SzuroUnitID")

        EESZTInit()

        MainMenu.SetPraxisTitle($"{NucleusApp.SzolgaltatoAdatok.Nev}  |  {NucleusApp.SzolgaltatoAdatok.Azonosito}", Drawing.Color.Empty)

        NucleusApp.AppForms.BetegKereso = New telroZo.Nucleus.Common.Betegkereso
        ' The shared patient search form is created once, here, and its NewPatient event is routed
        ' to this class's NewPatient handler.
        AddHandler DirectCast(NucleusApp.AppForms.BetegKereso, telroZo.Nucleus.Common.Betegkereso).NewPatient, AddressOf NewPatient

        NucleusApp.EGYSEEnabled = True
        NucleusApp.EDOCEnabled = True

        'Vizsgalati lap
        If NucleusApp.UseACLs Then
            ' The KK list printing option and the Behivo menu are set up only with ACLs, and the
            ' menu is enabled only when BHivoURL is not empty.
            NucleusApp.GlobalOptions.PrintKKList = NucleusApp.DBConn.GetConfigTrue("PrintKKodList")
            Behivo = NucleusApp.DBConn.GetConfig("BHivoURL")
            If Behivo.Length > 0 Then
                MainMenu.EnableBehivo(Behivo)
            End If
        End If

        NucleusApp.AppConfig.KeepEESZTFiles = NucleusApp.DBConn.GetConfigTrue("KeepEESZTFiles")

        ' A template folder set locally takes precedence; the database value fills it only when
        ' the local one is empty.
        If String.IsNullOrEmpty(NucleusApp.AppConfig.TemplateFolder) Then NucleusApp.AppConfig.TemplateFolder = NucleusApp.DBConn.GetConfig("Templates")
        NucleusApp.CustomFooter = File.Exists($"{NucleusApp.AppDataFolder}\footer.rtf")

        NucleusApp.LnkUrl = NucleusApp.DBConn.GetConfig("LnkUrl")

        ' The BNO list update runs for IsFemina unless UseBNOLat equals "false" in any letter
        ' case; an empty value also triggers it.
        If NucleusApp.IsFemina AndAlso NucleusApp.DBConn.GetConfig("UseBNOLat").ToLower <> "false" Then
            telroZo.Nucleus.Common.DataModel.Lists.UpdtBNOLat()
        End If

        ' The splash screen is closed only after all configuration steps. Every progress call
        ' checks IsDisposed because the splash may already be gone.
        If Not SPScreen.IsDisposed Then
            SPScreen.Close()
            SPScreen.Dispose()
        End If

        If Environment.GetCommandLineArgs().Contains("/showrelnotes") Then
            NucleusApp.ShowHelp(True, My.Resources.OnlineDocs & BinVer.Replace(".", "-"), "Változások a Nucleus MD programban", BinVer, False)
        End If

        If Not String.IsNullOrEmpty(NucleusApp.SzolgaltatoAdatok.OTHAzon) Then
            ' The login report is sent only when the provider has an OTHAzon value.
            CloudLog.SendLogin(NucleusApp.SzolgaltatoAdatok.OTHAzon, "MD", BinVer, NucleusApp.GUID)
        End If

        MainMenu.StartWatchDog()

        NucleusApplication.SetStatsLogging(telroZo.Nucleus.EESZT.EESZTService.STATS)
        NucleusApp.InitializeCognitiveFunctions()
        CloudLog.SendLicInfo(NucleusApp.GUID, "??")

        Dim MedioPar As New NucleusApplication.ConfigPar("Medio")
        ' Medio is initialised only when its Config entry exists, that is, when ConfigPar reports
        ' a Version other than -1.
        If MedioPar.Version <> -1 Then
            NucleusApp.InitializeMedio(MedioPar.Resource, MedioPar.ConfigString, NucleusApp.LoggedInUser.Azonosito)
        End If

        NucleusApp.Idopontfoglalo = New NucleusApplication.ConfigPar("Idopontfoglalo")
    End Sub

#End Region

#End Region

End Class
