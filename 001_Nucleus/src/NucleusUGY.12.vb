' Runs application startup for the main menu form and hosts a few small menu handlers. Startup
' reads the configuration and connects to the database, reopening the settings dialog until a
' connect succeeds. It then validates the database and the licence. When the update site answers,
' it also checks for program updates, clock drift and reference-data updates. After that it logs
' the user in, runs the schema upgrades, loads stored credentials and starts the background
' services. The failing branches of the validation steps end in
' NucleusApplication.JumpOut(MainMenu). Shared state sits on NucleusApp and on fields of this
' partial class such as OJOTEUser, OrvosAdatok and ReceptFormat.
Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports System.Threading
Imports telroZo.Nucleus.Common.NTP
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.EESZT

Partial Public Class NucleusUGY

    ''' <summary>
    ''' Each step depends on the ones before it: the connection must exist before validation,
    ''' logging and licence checks, and the login must finish before upgrades and user parameters
    ''' load.
    ''' </summary>
    Private Sub MainMenu_FormLoaded(sender As Object, e As EventArgs)
        Dim uE As Integer
        Dim ConnectedByConnStr As Boolean = False

        Dim AppVersion = My.Application.Info.Version.ToString

        Dim splash = SplashScreen
        MainMenu.Visible = False
        ' The external callback is registered before any other startup work runs.
        NucleusApp.ExtCallBackHandler = AddressOf CallBack
        Application.UseWaitCursor = True
        MainMenu.BringToFront()
        commonBinVersion = NucleusApplication.GetCommonBinVersion

        NucleusApp.ReadConfig()
        NucleusApp.UpdatePrinterConfig()
        ' The splash may already be closed, so every progress update is guarded by IsDisposed;
        ' DoEvents then lets it repaint while this handler blocks the UI thread.
        If Not splash.IsDisposed Then splash.SetProgress("Csatlakozás az adatbázishoz ...")
        Application.DoEvents()
        ' Both database settings empty is treated as a first run: the settings dialog is shown,
        ' then the configuration is reread so its saved values take effect.
        If NucleusApp.AppConfig.DBFile = "" And NucleusApp.AppConfig.DBInst = "" Then
            Dim bf As New BeallitasokUGY
            bf.ShowDialogMsg("A program most lett először elíndítva ezen a gépen. A következő ablakban kérem adja meg az általános alapadatokat!")
            bf.Dispose()
            NucleusApp.ReadConfig()
        End If

        ' If the user still left both settings empty, startup stops here.
        If NucleusApp.AppConfig.DBFile = "" And NucleusApp.AppConfig.DBInst = "" Then
            NucleusApplication.JumpOut(MainMenu)
        End If
        Dim connList As String() = {}
        ' The loop only leaves on a successful connect; each failure reopens the settings dialog
        ' and retries with the possibly changed configuration.
        While Not NucleusApp.ConnectionOK
            If NucleusApp.AppConfig.DBInst <> "" Then
                ' DBInst must hold exactly two parts separated by "|" (for example "server|db"),
                ' passed as the first two arguments; any other count skips the connect, so
                ' ConnectedByConnStr stays False and the dialog reopens.
                connList = NucleusApp.AppConfig.DBInst.Split("|")
                If connList.Length = 2 Then
                    ConnectedByConnStr = NucleusApp.DBConnect(connList(0), connList(1), "NucleusUser", "<DB_PASSWORD>")
                End If
            Else
                ' With no DBInst, the file-based connect is used with the configured engine
                ' version and file.
                ConnectedByConnStr = NucleusApp.DBConnect(NucleusApp.AppConfig.DBCEVer, NucleusApp.AppConfig.DBFile, "<DB_PASSWORD>")
            End If
            If ConnectedByConnStr Then
                NucleusApplication.ShowDesktopAlert("Az adatbáziskapcsolat létrejött.", NucleusApplication.AlertImage.Ok, eDesktopAlertColor.Green)
                MainMenu.SetStatus("DBCN", Color.LimeGreen)
                NucleusApp.ConnectionOK = True
                Exit While
            Else
                NucleusApplication.ShowDesktopAlert("Az adatbáziskapcsolat nem jött létre! Ellenőrizze a beállításokat!", NucleusApplication.AlertImage.Warning, eDesktopAlertColor.Red)
                MainMenu.SetStatus("DBCN", Color.Red)
                NucleusApp.ConnectionOK = False
                Dim ff As New BeallitasokUGY
                ff.ShowDialog()
                ff.Dispose()
            End If
        End While
        Thread.Sleep(3000)
        If Not NucleusApp.ValidateDB(NucleusApplication.FE.GP) Then
            NucleusApplication.JumpOut(MainMenu)
        End If

        ' The GUID is set before logging starts and is sent again with CloudLog.SendLogin at the
        ' end of startup.
        NucleusApp.GUID = NucleusApp.GetGUID("UGY", -1)
        NucleusApp.LogInit()
        NucleusApp.LogLog("Startup")
        If Not splash.IsDisposed Then splash.SetProgress("Licensz ellenőrzése...")
        Application.DoEvents()
        ' An existing key is checked early; an invalid one is cleared so the licence prompt
        ' further down runs.
        If NucleusApp.AppConfig.LicKey <> "" Then
            LoadAndSetLicence()
            If Not NucleusApp.CheckLicence(NucleusApp.AppConfig.LicKey) Then
                NucleusApp.AppConfig.LicKey = ""
            End If
        End If
        MainMenu.SetPraxisTitle(NucleusApp.SzolgaltatoAdatok.Nev & "  |  " & NucleusApp.SzolgaltatoAdatok.Azonosito, Color.Empty)
        If Not splash.IsDisposed Then splash.SetProgress("Programfrissítések keresése...")
        Application.DoEvents()
        ' InternetActive gates the early update, the clock check and the whole online block after
        ' login.
        Dim InternetActive = AutoUpdate.CheckUpdateWebSite(My.Resources.WebResources)
        If InternetActive Then
            MainMenu.SetStatus("INET", Color.LimeGreen)
            ' The early update only runs for providers whose identifier appears in the TestUsers
            ' resource.
            If NucleusApp.SzolgaltatoAdatok.Azonosito IsNot Nothing AndAlso My.Resources.TestUsers.Contains(NucleusApp.SzolgaltatoAdatok.Azonosito) Then
                AutUpdateStarter(True)
            End If
        Else
            MainMenu.SetStatus("INET", Color.Red)
            NucleusApplication.ShowDesktopAlert("Az automatikus frissítések web helye nem érhető el. Lehet, hogy nincs internet kapcsolata.", NucleusApplication.AlertImage.Warning, eDesktopAlertColor.Red)
        End If


        MainMenu.BringToFront()

        ' The settings dialog may set a key; if none was given, or the new one fails CheckLicence,
        ' startup ends.
        If NucleusApp.AppConfig.LicKey = "" Then
            Dim bf As New BeallitasokUGY
            bf.ShowDialogMsg("A szoftver licenszkulcs még nincs hozzárendelve a telepítéshez, vagy a hozzárendelt kulcs a megnyitott adatbázishoz nem használható. A konfigurációs ablakban állítsa be a licenszinformációkat!")
            bf.Dispose()
            If NucleusApp.AppConfig.LicKey = "" Then NucleusApplication.JumpOut(MainMenu)
            LoadAndSetLicence()
            If Not NucleusApp.CheckLicence(NucleusApp.AppConfig.LicKey) Then
                NucleusApp.AppConfig.LicKey = ""
                MsgBox("Az érvényben lévő licenszfájl a megnyitott adatbázishoz nem használható", MsgBoxStyle.Critical, "Licenszfájl hiba")
                NucleusApplication.JumpOut(MainMenu)
            End If
        End If


        NucleusApp.Restricted = NucleusApp.DBConn.GetConfigTrue("Restricted")
        If InternetActive Then
            If Not splash.IsDisposed Then splash.SetProgress("Rendszeridő ellenőrzése publikus időszerverekkel ...")
            Dim NTPClient = New Client("time.google.com")
            ' CheckTime fills uE by reference, and Math.Abs treats a clock ahead or behind alike;
            ' if the check itself fails, the CLCK status is left unchanged.
            If NTPClient.CheckTime(uE) Then
                If Math.Abs(uE) < 300000 Then
                    MainMenu.SetStatus("CLCK", Color.LimeGreen)
                Else
                    MainMenu.SetStatus("CLCK", Color.Red)
                    NucleusApplication.ShowDesktopAlert("A rendszeridő nem pontos. Állítsa be a számítógép óráját!", NucleusApplication.AlertImage.Warning,
                                                       eDesktopAlertColor.Red)
                End If
            End If
            Dim DBTimeDiff = CInt(NucleusApp.DBConn.RunScalarQry(String.Format("SELECT DateDiff(ms,'{0:yyyy-MM-dd HH:mm:ss.ff}',Getdate())", Now())))
        End If

        If Not NucleusApp.DBConn.TestConnection Then NucleusApplication.JumpOut(MainMenu)
        Ugyeletvezeto = New Orvos(NucleusApp.DBConn.GetDataXML("RecordType='Orvos' And Version=1"))

        If Not splash.IsDisposed Then splash.SetProgress("Bejelentkezés a Nucleus rendszerbe ...")
        Application.UseWaitCursor = False
        Dim lng As LoginForm = New LoginForm
        ' Only Abort counts as a failed login, logged with the entered user name; any other dialog
        ' result is treated as success.
        If lng.ShowDialog() = DialogResult.Abort Then
            MsgBox("A bejelentkezés nem sikerült!", MsgBoxStyle.Critical, "Bejelentkezés")
            NucleusApp.LogLog(String.Format("Login failed: {0}", lng.User))
            lng.Dispose()
            NucleusApplication.JumpOut(MainMenu)
        Else
            NucleusApp.LogLog("Logged in")
            NucleusApp.LoggedInUser = New UserInfo(lng.AuthenticatedUser)
            ' OrvosAdatok is replaced only for user levels below 3; LoadUserPars further down
            ' reads its Nev.
            If NucleusApp.LoggedInUser.UserLevel < 3 Then OrvosAdatok = NucleusApp.LoggedInUser.OrvosInfo
            lng.Dispose()
        End If

        Application.UseWaitCursor = True
        CheckDBVer()
        Dim DBCreateTaskID As String = NucleusApp.DBConn.GetConfig("telroZoTask")
        ' The task IDs are compared as yyyyMMdd strings, so ordering is lexicographic: a stored
        ' "20170601" runs Upgrade2 and Upgrade3 but not Upgrade1. An empty value runs all three,
        ' and a value of "20211021" or later runs none.
        If DBCreateTaskID < "20211021" Then
            If Not splash.IsDisposed Then splash.SetProgress("Adatbázis frissítés...")

            If DBCreateTaskID < "20171025" Then
                If DBCreateTaskID < "20170505" Then
                    Upgrade1()
                End If
                Upgrade2()
            End If
            Upgrade3()
        End If


        ' Demo mode skips every online step, the same as having no internet.
        If InternetActive AndAlso Not NucleusApp.DemoMode Then
            If Not splash.IsDisposed Then splash.SetProgress("Programfrissítések keresése ...")
            Application.DoEvents()
            AutUpdateStarter(False)
            'Üzenetküldés
            '************
            Dim upd As String = Messages.GetRemoteXml(My.Resources.WebResources + "Update/Nucleus.UGY.message.xml")
            ' The general message comes first and is dropped if it starts with "http"; otherwise
            ' two line breaks separate it from the provider-specific message appended next.
            Dim MSG As String = Messages.CheckForMessages(upd, "XXXXXXXXX")
            If MSG <> "" Then
                If MSG.StartsWith("http") Then
                    MSG = ""
                Else
                    MSG += "<br/><br/>"
                End If
            End If

            MSG += Messages.CheckForMessages(upd, NucleusApp.SzolgaltatoAdatok.Azonosito)

            If MSG <> "" Then
                NucleusApplication.ShowInfo("Szolgáltatói üzenet", MSG, Nothing)
            End If

            If Not splash.IsDisposed Then splash.SetProgress("Gyógyszeradatbázis frissítéseinek keresése ...")
            Application.DoEvents()

            ' PUPHA Adatbázis frissítések
            NucleusApp.PuphaDBDate = CStr(NucleusApp.DBConn.RunScalarQry("SELECT ConfigString From Config WHERE ConfigPar='PUPHA_Dátum'"))
            ' A non-empty result means the update list has a newer PUPHA package than the stored
            ' date; the updater dialog applies it.
            Dim Update = AutoUpdate.CheckForPUPHAUpdate(My.Resources.WebResources + "Update/Nucleus.UGY.update.xml", "PUPHADB", NucleusApp.PuphaDBDate, My.Application.Info.Version.ToString)
            If Update <> "" Then
                Dim upd2 = New DBUpdater
                NucleusApp.PuphaDBDate = upd2.ShowDialog(Update)
                upd2.Dispose()
            End If

            ' The date is reread from the Config table, so the stored value wins over what the
            ' dialog returned.
            NucleusApp.PuphaDBDate = CStr(NucleusApp.DBConn.RunScalarQry("SELECT ConfigString From Config WHERE ConfigPar='PUPHA_Dátum'"))
            'Gyógyszer törzsadat frissítések keresése
            If NucleusApp.PuphaDBDate = "00000000" Then
                ' "00000000" is treated as a missing or outdated drug database, and startup stops.
                MsgBox("A gyógyszer adatbázis nem létezik vagy elavult!" + vbCrLf + "A gyógyszertörzs frissítése nélkül nem használhatja a programot.", MsgBoxStyle.Critical, "Hibás gyógyszer adatbázis")
                NucleusApplication.JumpOut(MainMenu)
            End If

            'Törzsadat frissítések keresése
            If Not splash.IsDisposed Then splash.SetProgress("Törzsadat frissítések keresése ...")
            Application.DoEvents()
            ' The GYFINT date stored in Config is compared against the update list in the same way
            ' as the PUPHA check.
            Dim Datum = CStr(NucleusApp.DBConn.RunScalarQry("SELECT ConfigString From Config WHERE ConfigPar='GYFINT'"))
            Update = AutoUpdate.CheckForINTUpdate(My.Resources.WebResources + "Update/Nucleus.UGY.update.xml", "INTDB", Datum, My.Application.Info.Version.ToString)
            If Update <> "" Then
                Dim upd3 = New DBUpdater
                upd3.ShowDialog("INT", Update)
                upd3.Dispose()
            End If
        Else
            ' Offline or in demo mode, only the stored PUPHA date is loaded, and the "00000000"
            ' check does not run.
            NucleusApp.PuphaDBDate = CStr(NucleusApp.DBConn.RunScalarQry("SELECT ConfigString From Config WHERE ConfigPar='PUPHA_Dátum'"))
        End If


        Dim LastUserOJOTE As Object
        ' The stored value has the form "user|password"; only exactly two parts are applied,
        ' otherwise OJOTEUser and OJOTEPwd keep their previous values.
        LastUserOJOTE = NucleusApp.DBConn.RunScalarQry("SELECT XML FROM Data WHERE RecordType='Password' AND RecordKey='OJOTE'")
        If LastUserOJOTE IsNot Nothing Then
            Dim UPass = LastUserOJOTE.ToString.Split("|")
            If UPass.Length = 2 Then
                OJOTEUser = UPass(0)
                OJOTEPwd = UPass(1)
            End If
        End If

        Dim LastUserEJEL As Object
        ' The eJelentes credentials use the same "user|password" layout and the same two-part
        ' rule.
        LastUserEJEL = NucleusApp.DBConn.RunScalarQry("SELECT XML FROM Data WHERE RecordType='Password' AND RecordKey='eJelentes'")
        If LastUserEJEL IsNot Nothing Then
            Dim UPass = LastUserEJEL.ToString.Split("|")
            If UPass.Length = 2 Then
                EJELUser = UPass(0)
                EJELPwd = UPass(1)
            End If
        End If

        If Not splash.IsDisposed Then splash.SetProgress("Dokumentum-arhívum fájlok inicializálása ...")
        Application.DoEvents()
        NucleusApp.SetArchiveFile()

        MainMenu.SetLayout(NucleusApp.GUI.MBarX, NucleusApp.GUI.MBarY, NucleusApp.GUI.MBarLayout = 1)
        MainMenu.BarStyle = NucleusApp.GUI.MenuStyle
        MainMenu.BringToFront()

        ' The TAJ check needs the OJOTE credentials loaded above and starts suspended if
        ' TAJELL_OFF is checked; unfinished checks are resumed right after.
        NucleusApp.InitTAJCheck(0, OJOTEUser, OJOTEPwd, TAJELL_OFF.Checked, New EventHandler(AddressOf TAJCheckConsole.TAJCheckCallBack), Nothing)
        NucleusApp.AppForms.TAJKonzol.ContinueNotFinishedTAJcheck()
        PraxisCalendar.ProcessCalendarStatus()

        Application.UseWaitCursor = False
        ' ReceptFormat becomes 2005 only when the config string is exactly "2005"; any other value
        ' leaves the field unchanged.
        If NucleusApp.DBConn.GetConfig("ReceptFormat") = "2005" Then
            ReceptFormat = 2005
        End If
        UpdateBackupInfo()

        NucleusApp.LoadUserPars(OrvosAdatok.Nev, "UGY")
        EESZTInit()
        NucleusApp.EGYSEEnabled = True

        NucleusApp.AppForms.BetegKereso = New Betegkereso
        ' The argument list includes the executable path, and the "/showrelnotes" match is exact
        ' and case-sensitive.
        Dim commands() As String = Environment.GetCommandLineArgs()
        Dim ShowReleaseNotes As Boolean = False
        If commands.Length > 0 Then
            For Each param In commands
                If param = "/showrelnotes" Then ShowReleaseNotes = True
            Next
        End If
        ' The splash is closed before the release-notes window so it cannot cover it.
        If Not splash.IsDisposed Then
            splash.Close()
            splash.Dispose()
        End If
        If ShowReleaseNotes Then
            NucleusApp.ShowHelp(True, My.Resources.OnlineDocs + AppVersion.Replace(".", "-"), "Változások a Nucleus GP (Ügyelet) programban", AppVersion, False)
        End If

        CloudLog.SendLogin("GP", AppVersion, NucleusApp.GUID)
        MainMenu.StartWatchDog()
        NucleusApplication.SetStatsLogging(EESZTService.STATS)
    End Sub

    ''' <summary>
    ''' Marks the last-backup display red when the stored LastBackup text sorts before the date five
    ''' days ago in "yyyy.MM.dd" form. The comparison is a string comparison, so it only orders
    ''' correctly when LastBackup uses that same format. The colour stays empty otherwise.
    ''' </summary>
    Friend Sub UpdateBackupInfo()
        Dim LastBackup As String
        Dim datum As Date
        LastBackup = NucleusApp.DBConn.GetConfig("LastBackup")
        Dim col = Drawing.Color.Empty
        datum = Today.AddDays(-5)
        If datum.ToString("yyyy.MM.dd") > NucleusApp.DBConn.GetConfig("LastBackup") Then col = Color.Red
        MainMenu.SetLastBackup(LastBackup, col)
    End Sub

    ''' <summary>
    ''' Passes the sender as both of the first two arguments and casts e to oEventArgs; other
    ''' EventArgs types would fail the cast.
    ''' </summary>
    Friend Sub F1CallBack(sender As Object, e As EventArgs)
        F1Lists(sender, sender, CType(e, oEventArgs))
    End Sub

    ''' <summary>
    ''' Creates a new document in two steps: first a template is chosen from the resource list, then
    ''' a record is chosen in the patient finder. A cancelled choice yields "" or a DocID of zero,
    ''' and either ends the method.
    ''' </summary>
    Private Sub UjIrat()
        Dim CL As String
        Dim DocID As Long

        Dim AC = New ResourceList("Iratminták, feljegyzések", "Válasszon az iratminták közül:", Nothing, "nedReport','RTFDoc", 2, "Új E-Rendelés feljegyzés", "Új nővérnapló-bejegyzés", "Boríték nyomtatás")
        CL = AC.ShowDlg
        AC.Dispose()
        If CL <> "" Then
            DocID = NucleusApp.AppForms.BetegKereso.ShowDlg(False)
            If DocID > 0 Then
                ' User had both selection (DocID <> 0) and has selected a place from the applist
                If CL = "BiankoRcpt" Then
                    ' The blank prescription is printed for the root record of the chosen entry,
                    ' not for the entry itself.
                    Dim rid = Data.GetRoot(DocID)
                    PrintBiankoRecept(rid)
                Else
                    ' The document is written for the sheet the chosen record hangs under (its root), and is listed there.
                    Dim rpt As nedReportForm = NewReport(Data.GetRoot(DocID), CL, 1, False, Nothing)
                    If rpt IsNot Nothing Then rpt.ParentID = rpt.RootID
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The console window is only shown once it has been created.
    ''' </summary>
    Private Sub TAJCheckStatus_Click(sender As Object, e As EventArgs)
        If NucleusApp.AppForms.TAJKonzol IsNot Nothing Then
            NucleusApp.AppForms.TAJKonzol.Show()
            NucleusApp.AppForms.TAJKonzol.BringToFront()
        End If
    End Sub


    ''' <summary>
    ''' The menu item acts as a toggle, and its new checked state suspends or resumes the TAJ check;
    ''' the null-conditional call does nothing while no console exists.
    ''' </summary>
    Private Sub TAJELL_OFF_Click(sender As Object, e As EventArgs)
        TAJELL_OFF.Checked = Not TAJELL_OFF.Checked
        NucleusApp.AppForms.TAJKonzol?.SuspendTAJCheck(TAJELL_OFF.Checked)
    End Sub

    Private Sub MainMenu_OnLineHelpClicked(sender As Object, e As EventArgs)
        NucleusApp.ShowHelp(False, My.Resources.WebResources + "help/toc.html", "Nucleus felhasználói segédlet", "On-line segítség", True)
    End Sub

    ''' <summary>
    ''' Opens the same release-notes page as the /showrelnotes startup switch, built from the
    ''' running version.
    ''' </summary>
    Private Sub MainMenu_VerzioinfoClicked(sender As Object, e As EventArgs)
        Dim AppVersion = My.Application.Info.Version.ToString
        NucleusApp.ShowHelp(True, My.Resources.OnlineDocs + AppVersion.Replace(".", "-"), "Változások a Nucleus GP (Ügyelet) programban", AppVersion, False)
    End Sub


End Class
