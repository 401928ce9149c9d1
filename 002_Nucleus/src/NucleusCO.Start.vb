Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports telroZo.Common
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.EESZT

Partial Public Class NucleusCO

#Region "Start-up"

    ''' <summary>
    ''' Runs the start-up of the CO front-end in the order of the MD program: configuration,
    ''' database connection (settings dialog until it works), database check, licence (settings
    ''' dialog, exit without a valid key), then behind the licence: update site, clock, schema
    ''' upgrades (Config telroZoTask), drug and master-data updates, CheckDBVer, data conversion,
    ''' login, practice, TAJ check, archive, eMedworks, EESZT, finders and the active employer.
    ''' Any failing check ends the program through JumpOut.
    ''' </summary>
    Private Sub MainMenu_FormLoaded(sender As Object, e As EventArgs)
        Dim TimeDiff As Integer
        Dim ConnectionOK As Boolean = False
        Dim E2Online As Boolean
        Dim BinVer As String = My.Application.Info.Version.ToString
        Dim SPScreen As SplashScreen = My.Forms.SplashScreen

        MainMenu.Visible = False
        NucleusApp.ExtCallBackHandler = AddressOf CallBack
        Application.UseWaitCursor = True
        MainMenu.BringToFront()

        commonBinVersion = NucleusApplication.GetCommonBinVersion()
        NucleusApp.ReadConfig()
        NucleusApp.UpdatePrinterConfig()

        If Not SPScreen.IsDisposed Then SPScreen.SetProgress("Csatlakozás az adatbázishoz ...")
        Application.DoEvents()

        ' No database file and no instance: first start on this machine. The config is read again
        ' so that what the dialog saved takes effect; still nothing ends the program.
        If NucleusApp.AppConfig.DBFile = "" And NucleusApp.AppConfig.DBInst = "" Then
            Using BeallForm As New Beallitasok
                BeallForm.ShowDialogMsg("A program most lett először elíndítva ezen a gépen. A következő ablakban kérem adja meg az általános alapadatokat!")
            End Using
            NucleusApp.ReadConfig()
        End If
        If NucleusApp.AppConfig.DBFile = "" And NucleusApp.AppConfig.DBInst = "" Then
            NucleusApplication.JumpOut(MainMenu)
        End If

        ' Retried until a connection works, with the settings dialog after each failure. The CO
        ' dialog has no exit button: leaving it without OK ends the program. The user and
        ' passwords are the ones the CO settings dialog connects with.
        Do While Not NucleusApp.ConnectionOK
            If NucleusApp.AppConfig.DBInst <> "" Then
                Dim sPars() As String = NucleusApp.AppConfig.DBInst.Split("|"c)
                If sPars.Length = 2 Then ConnectionOK = NucleusApp.DBConnect(sPars(0), sPars(1), "NucleusCOUser", "<SQLSERVER_PASSWORD>")
            Else
                ConnectionOK = NucleusApp.DBConnect(NucleusApp.AppConfig.DBCEVer, NucleusApp.AppConfig.DBFile, "<SQLCE_PASSWORD>")
            End If

            If ConnectionOK Then
                NucleusApplication.ShowDesktopAlert("Az adatbáziskapcsolat létrejött.", NucleusApplication.AlertImage.Browser, eDesktopAlertColor.Green)
                MainMenu.SetStatus("DBCN", Color.LimeGreen)
                NucleusApp.ConnectionOK = True
            Else
                NucleusApplication.ShowDesktopAlert("Az adatbáziskapcsolat nem jött létre! Ellenőrizze a beállításokat!", NucleusApplication.AlertImage.Warning, eDesktopAlertColor.DarkOrange)
                MainMenu.SetStatus("DBCN", Color.Red)
                NucleusApp.ConnectionOK = False
                Using BeallForm As New Beallitasok
                    If BeallForm.ShowDialog() <> DialogResult.OK Then NucleusApplication.JumpOut(MainMenu)
                End Using
            End If
        Loop

        System.Threading.Thread.Sleep(3000)

        If Not NucleusApp.ValidateDB(NucleusApplication.FE.CO) Then NucleusApplication.JumpOut(MainMenu)

        NucleusApp.GUID = NucleusApp.GetGUID("CO", -1)
        NucleusApp.LogInit()
        NucleusApp.LogLog("Startup")

        NucleusApp.UseACLs = NucleusApp.DBConn.GetConfigTrue("UseACLs")

        If Not SPScreen.IsDisposed Then SPScreen.SetProgress("Licensz ellenőrzése...")
        Application.DoEvents()

        ' A stored key is checked against the provider loaded with it; a failing key is cleared so
        ' that the block below asks for a new one.
        If NucleusApp.AppConfig.LicKey <> "" Then
            LoadAndSetLicence()
            If Not NucleusApp.CheckLicence(NucleusApp.AppConfig.LicKey) Then
                NucleusApp.AppConfig.LicKey = ""
            End If
        End If

        If Not SPScreen.IsDisposed Then SPScreen.SetProgress("Programfrissítések keresése...")
        Application.DoEvents()

        ' E2Online gates the clock check and every download below.
        E2Online = AutoUpdate.CheckUpdateWebSite(My.Resources.WebResources)
        If E2Online Then
            MainMenu.SetStatus("INET", Color.LimeGreen)
        Else
            MainMenu.SetStatus("INET", Color.Red)
            NucleusApplication.ShowDesktopAlert("Az automatikus frissítések web helye nem érhető el. Lehet, hogy nincs internet kapcsolata.", NucleusApplication.AlertImage.Warning, eDesktopAlertColor.DarkOrange)
        End If
        MainMenu.BringToFront()

        ' Licence: one more chance in the settings dialog; a key still missing or failing ends
        ' the program.
        If NucleusApp.AppConfig.LicKey = "" Then
            Using BeallForm As New Beallitasok
                BeallForm.ShowDialogMsg("A szoftver licenszkulcs még nincs hozzárendelve a telepítéshez, vagy a hozzárendelt kulcs a megnyitott adatbázishoz nem használható. A konfigurációs ablakban állítsa be a licenszinformációkat!")
            End Using

            If NucleusApp.AppConfig.LicKey = "" Then
                NucleusApplication.JumpOut(MainMenu)
            End If

            LoadAndSetLicence()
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
                ' TimeDiff is in milliseconds: five minutes either way is accepted.
                If Math.Abs(TimeDiff) < 300 * 1000 Then
                    MainMenu.SetStatus("CLCK", Color.LimeGreen)
                Else
                    MainMenu.SetStatus("CLCK", Color.Red)
                    NucleusApplication.ShowDesktopAlert("A rendszeridő nem pontos. Állítsa be a számítógép óráját!", NucleusApplication.AlertImage.Warning, eDesktopAlertColor.DarkOrange)
                End If
            End If
        End If

        If Not NucleusApp.DBConn.TestConnection() Then NucleusApplication.JumpOut(MainMenu)

        ' "yyyyMMdd" text compares like dates. Each upgrade runs while the stored value is below the
        ' date it writes, so an older database passes through every later step in order.
        Dim currNeedITTAsk As String = NucleusApp.DBConn.GetConfig("telroZoTask")
        If currNeedITTAsk < "20240825" Then
            If Not SPScreen.IsDisposed Then SPScreen.SetProgress("Adatbázis frissítés...")
            If currNeedITTAsk < "20211021" Then
                If currNeedITTAsk < "20210215" Then
                    If currNeedITTAsk < "20180525" Then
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

        If E2Online Then
            If Not SPScreen.IsDisposed Then SPScreen.SetProgress("Programfrissítések keresése ...")
            Application.DoEvents()
            AutUpdateStarter()
            Dim RemoteXml = Messages.GetRemoteXml($"{My.Resources.WebResources}Update/Nucleus.MD.message.xml")
            ' A general message that is a link is dropped; other text comes before the provider's
            ' own messages.
            Dim MsgStr As String = Messages.CheckForMessages(RemoteXml, "XXXXXXXXX")
            If MsgStr <> "" Then
                If MsgStr.StartsWith("http") Then
                    MsgStr = ""
                Else
                    MsgStr &= "<br/><br/>"
                End If
            End If
            MsgStr &= Messages.CheckForMessages(RemoteXml, NucleusApp.SzolgaltatoAdatok.Azonosito)
            If MsgStr <> "" Then NucleusApplication.ShowInfo("Szolgáltatói üzenet", MsgStr, Nothing)
            MainMenu.AddJogszItems(Messages.CheckForLinks(RemoteXml))

            If Not SPScreen.IsDisposed Then SPScreen.SetProgress("Gyógyszeradatbázis frissítéseinek keresése ...")
            Application.DoEvents()

            NucleusApp.PuphaDBDate = NucleusApp.DBConn.RunScalarQry("SELECT ConfigString From Config WHERE ConfigPar='PUPHA_Dátum'")
            Dim puphaUpdate As String = AutoUpdate.CheckForPUPHAUpdate($"{My.Resources.WebResources}Update/Nucleus.MD.update.xml", "PUPHADB", NucleusApp.PuphaDBDate, BinVer)
            If puphaUpdate <> "" Then
                Using DBUp As New DBUpdater
                    DBUp.ShowDialog(puphaUpdate)
                End Using
            End If
            ' The stored date counts, not the dialog's answer; "00000000" means no usable drug
            ' database.
            NucleusApp.PuphaDBDate = NucleusApp.DBConn.RunScalarQry("SELECT ConfigString From Config WHERE ConfigPar='PUPHA_Dátum'")
            If NucleusApp.PuphaDBDate = "00000000" Then
                MsgBox("A gyógyszer adatbázis nem létezik vagy elavult!" & vbNewLine &
                "A gyógyszertörzs frissítése nélkül nem használhatja a programot.", MsgBoxStyle.Critical, "Hibás gyógyszer adatbázis")
                NucleusApplication.JumpOut(MainMenu)
            End If

            If Not SPScreen.IsDisposed Then SPScreen.SetProgress("Törzsadat frissítések keresése ...")
            Application.DoEvents()
            Dim CurrInt As String = NucleusApp.DBConn.RunScalarQry("SELECT ConfigString From Config WHERE ConfigPar='GYFINT'")
            Dim IntUpdt As String = AutoUpdate.CheckForINTUpdate($"{My.Resources.WebResources}Update/Nucleus.MD.update.xml", "INTDB", CurrInt, BinVer)
            If IntUpdt <> "" Then
                Using DBUp As New DBUpdater
                    DBUp.ShowDialog("INT", IntUpdt)
                End Using
            End If
        Else
            NucleusApp.PuphaDBDate = NucleusApp.DBConn.RunScalarQry("SELECT ConfigString From Config WHERE ConfigPar='PUPHA_Dátum'")
        End If

        CheckDBVer()

        If Not SPScreen.IsDisposed Then SPScreen.SetProgress("Adakarbantartások ...")
        DataConv()

        If Not SPScreen.IsDisposed Then SPScreen.SetProgress("Bejelentkezés ...")

        ' A login is asked for with ACLs or when the practice's doctor has a password;
        ' otherwise the doctor is the administrator without a prompt.
        If NucleusApp.UseACLs OrElse NucleusApplication.Security.UserHasPassword($"{OrvosAdatok.PecsetSzam} - {OrvosAdatok.Nev}") > 0 Then
            Application.UseWaitCursor = False
            Using LoginScrn As New LoginForm
                If LoginScrn.ShowDialog() = DialogResult.Abort Then
                    MsgBox("A bejelentkezés nem sikerült!", MsgBoxStyle.Critical, "Bejelentkezés")
                    NucleusApp.LogLog($"Login failed: {LoginScrn.User}")
                    NucleusApplication.JumpOut(MainMenu)
                End If
                NucleusApp.LogLog("Logged in")
                NucleusApp.LoggedInUser = New UserInfo(LoginScrn.AuthenticatedUser)
            End Using

            ' The password key drops a leading "O" of the identifier. A first password is demanded
            ' only with Config ForcePwd; aborting it ends the program.
            Dim pwdLogin As String = $"{NucleusApp.LoggedInUser.Azonosito} - {NucleusApp.LoggedInUser.Nev}"
            If pwdLogin.StartsWith("O") Then pwdLogin = pwdLogin.Substring(1)
            If NucleusApplication.Security.UserHasPassword(pwdLogin) <= 0 AndAlso NucleusApp.DBConn.GetConfigTrue("ForcePwd") Then
                Using passw As New PwdChange(pwdLogin)
                    If passw.ShowDialog() = DialogResult.Abort Then
                        MsgBox("A jelszó nélküli használat nem engedélyezett!", MsgBoxStyle.Critical, "Bejelentkezés")
                        NucleusApplication.JumpOut(MainMenu)
                    End If
                End Using
            End If
            Application.UseWaitCursor = True
        Else
            'Nincs felhasználó definiálva - OrvosAdatok az admin
            NucleusApp.LoggedInUser = New UserInfo(OrvosAdatok, True)
        End If

        RendelesValtas(Nothing)

        ' 2009 when the setting is missing or not a number.
        Dim RecVersion As String = NucleusApp.DBConn.GetConfig("Recept formátum")
        If String.IsNullOrEmpty(RecVersion) OrElse Not Integer.TryParse(RecVersion, ReceptFormat) Then ReceptFormat = 2009
        ' Only the first character of the work-place code is kept.
        Dim WorkPlace As String = NucleusApp.DBConn.GetConfig("WorkPlaceCode")
        If WorkPlace <> "" Then NucleusApp.AppConfig.Workplacecode = WorkPlace(0)

        'TAJEllenőrzés: the CO cards show the answers on their GYOGYSZERELES panel.
        TAJELL_PWD.Checked = TAJCheckConsole.SetOJOTEPwd(False)
        StartCOTajell()

        If Not SPScreen.IsDisposed Then SPScreen.SetProgress("Dokumentum-arhívum fájlok inicializálása ...")
        Application.DoEvents()

        OffLineArchive = NucleusApp.DBConn.GetConfig("OffLineArchive")
        NucleusApp.NetServerURL = NucleusApp.DBConn.GetConfig("NucleusNetURL")
        NucleusApp.SetArchiveFile()

        MainMenu.SetLayout(NucleusApp.GUI.MBarX, NucleusApp.GUI.MBarY, NucleusApp.GUI.MBarLayout = 1)
        MainMenu.BarStyle = NucleusApp.GUI.MenuStyle
        MainMenu.BringToFront()
        PraxisCalendar.ProcessCalendarStatus()

        Application.UseWaitCursor = False

        ' eMedworks: with several configurations (Config eMedWorksConf...) each gets its own
        ' sub-item; otherwise the item itself opens the window.
        eMedWorkSEnabled = NucleusApp.DBConn.GetConfigTrue("eMedWorkSEnabled")
        If eMedWorkSEnabled Then
            EMEDW.Enabled = True
            Dim ResList As List(Of String) = NucleusApp.DBConn.RunSqlToList("SELECT ResourceName FROM Config WHERE ConfigPar LIKE 'eMedWorksConf%'")
            If ResList.Count > 1 Then
                For Each ResourceName As String In ResList
                    Dim EmW As New ButtonItem(ResourceName, ResourceName)
                    AddHandler EmW.Click, AddressOf OpenEmedWorksDialog
                    EMEDW.SubItems.Add(EmW)
                Next
            Else
                AddHandler EMEDW.Click, AddressOf OpenEmedWorksDialog
            End If
        End If

        UpdateBackupInfo()

        NucleusApp.LoadUserPars(OrvosAdatok.Nev, "CO")

        EESZTInit()

        NucleusApp.AppForms.BetegKereso = New Betegkereso
        NucleusApp.AppForms.MunkltKereso = New Munkaltatok

        ' The first active employer of the employer list becomes the active one; without any,
        ' none is active and new employees cannot be registered.
        Dim Munk As Object() = NucleusApp.DBConn.RunSqlToRow("SELECT TOP(1) K.RecordID, D.RecordKey FROM Kartonok K INNER JOIN Data D ON D.ID=K.RecordID WHERE K.Type='Munkáltató' AND K.Status=0 ORDER BY D.RecordKey")
        If Munk IsNot Nothing Then SetActiveMunkaltato(CLng(Munk(0)), CStr(Munk(1)))

        NucleusApp.EGYSEEnabled = True
        NucleusApp.EDOCEnabled = True

        ' The splash screen stays until here.
        If Not SPScreen.IsDisposed Then
            SPScreen.Close()
            SPScreen.Dispose()
        End If

        If Environment.GetCommandLineArgs().Contains("/showrelnotes") Then MainMenu_VerzioinfoClicked(Nothing, Nothing)

        ' A login is reported only when the provider has an OTH identifier.
        If Not String.IsNullOrEmpty(NucleusApp.SzolgaltatoAdatok.OTHAzon) Then
            CloudLog.SendLogin(NucleusApp.SzolgaltatoAdatok.OTHAzon, "CO", BinVer, NucleusApp.GUID)
        End If

        MainMenu.StartWatchDog()
        NucleusApplication.SetStatsLogging(EESZTService.STATS)
    End Sub

#End Region

#Region "Biztonsági mentés"

    ''' <summary>
    ''' Shows the date of the last backup (Config LastBackup, "yyyy.MM.dd") in the menu bar, in
    ''' red when it is more than five days old. With ACLs the display is left unchanged.
    ''' </summary>
    Friend Sub UpdateBackupInfo()
        If NucleusApp.UseACLs Then Exit Sub
        Dim BackupTime As String = NucleusApp.DBConn.GetConfig("LastBackup")
        ' "yyyy.MM.dd" text orders like dates; an empty value counts as older than any.
        MainMenu.SetLastBackup(BackupTime, If(Today.AddDays(-5).ToString("yyyy.MM.dd") > BackupTime, Color.Red, Color.Empty))
    End Sub

#End Region

#Region "Makrók"

    ''' <summary>The F1 list handler given to the macro editor of the settings dialog.</summary>
    Friend Sub F1CallBack(sender As Object, e As EventArgs)
        F1Lists(sender, sender, DirectCast(e, oEventArgs))
    End Sub

#End Region

#Region "TAJELL"

    ''' <summary>
    ''' Starts (or restarts) the TAJ check console with the doctor's OJOTE login when the password
    ''' item is checked; the "off" item gives the starting suspended state.
    ''' </summary>
    Private Sub StartCOTajell()
        If TAJELL_PWD.Checked Then
            NucleusApp.InitTAJCheck(0, $"OBVN-{NucleusApp.LoggedInUser.OrvosInfo.PecsetSzam}USER", NucleusApp.DBConn.GetConfig($"OJOTE_{NucleusApp.LoggedInUser.OrvosInfo.PecsetSzam}"), TAJELL_OFF.Checked, AddressOf TAJCheckConsole.TAJCheckCallBackGY, Nothing)
        End If
    End Sub

    Private Sub TAJELL_PWD_Click(sender As Object, e As EventArgs)
        ' The item stays checked only when the password was set; the check restarts with it.
        TAJELL_PWD.Checked = TAJCheckConsole.SetOJOTEPwd(True)
        StartCOTajell()
    End Sub

    Private Sub TAJELL_OFF_Click(sender As Object, e As EventArgs)
        TAJELL_OFF.Checked = Not TAJELL_OFF.Checked
        ' Without a console only the menu state changes; it is read when the console starts.
        NucleusApp.AppForms.TAJKonzol?.SuspendTAJCheck(TAJELL_OFF.Checked)
    End Sub

    Private Sub TAJCheckStatus_Click(sender As Object, e As EventArgs)
        If NucleusApp.AppForms.TAJKonzol IsNot Nothing Then
            NucleusApp.AppForms.TAJKonzol.Show()
            NucleusApp.AppForms.TAJKonzol.BringToFront()
        End If
    End Sub

#End Region

End Class
