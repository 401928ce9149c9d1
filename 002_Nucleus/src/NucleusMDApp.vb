' Handles the NucleusMD main menu. One click handler works out which button was pressed and
' dispatches to modal dialogs, patient workflows and long-lived tool windows. The oncocytology
' log, pregnancy-care list, eDocuments manager and calendar are each held as one shared instance
' in NucleusApp.AppForms. The first click creates the window, attaches its close handler and shows
' it; later clicks restore and raise it. Exiting asks for confirmation, may warn about a stale
' backup, and saves the layout. Settings reload configuration-derived state once the options
' dialog closes.
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.EESZT
Imports telroZo.Common

Partial Public Class NucleusMD

#Region "Menu functions"

    ''' <summary>
    ''' All menu buttons share this handler and are told apart only by name, so a renamed button or
    ''' command silently falls into Case Else and does nothing.
    ''' </summary>
    Private Sub MainMenu_BtnClicked(sender As Object, e As EventArgs)
        Dim btnName As String

        If TypeOf sender Is DevComponents.DotNetBar.ButtonItem Then
            ' Command?.Name gives Nothing when no command is attached, which triggers the fallback
            ' to the item's own Name on the next line.
            btnName = CType(sender, DevComponents.DotNetBar.ButtonItem).Command?.Name
            If String.IsNullOrEmpty(btnName) Then btnName = CType(sender, DevComponents.DotNetBar.ButtonItem).Name
        Else
            ' Any sender that is not a ButtonItem must be a Control, because the cast fails
            ' otherwise.
            btnName = CType(sender, Control).Name
        End If

        Select Case btnName
            Case "TDBtn2"
                NucleusApp.LaunchRTFDoc("rtf_dornyil", 1, NucleusApp.TempRef, 0, OrvosAdatok, "DÖR rendelkezések felülbírálása nyilatkozat", False).Show()

#Region "'0' - Statistics"
            Case "Btn0104" 'MD statistics
                Using md As New StatisztikakMD
                    md.ShowDialog()
                End Using
            Case "Btn0105" 'Csoport editor
                Using GrSzerk As New Common.CsoportSzerk
                    GrSzerk.ShowDialog()
                End Using
            Case "Btn0108" 'Jelentések
                Using jel As New Jelentesek
                    jel.ShowDialog()
                End Using
            Case "Btn0106" 'Onkocytanaplo
                If NucleusApp.AppForms.OnkocytNaplo Is Nothing Then
                    Dim SzalayKod As String = NucleusApp.DBConn.GetConfig("SzalayKod")
                    ' The Szalay code from the config table is embedded in a pipe-separated
                    ' "label|value|E" string passed to the log window. CanAddNewNoRef is set on
                    ' the new instance before it is shown.
                    NucleusApp.AppForms.OnkocytNaplo = New Common.Naplo("Onkocytológiai napló", False, {"Kiértékeletlen", "Kiértékelt", "", "Csak kóros"}, True, True, True, True, False, True, {"Hozott lelet", "Törlés", "Előjegyzés", "eBeutalók küldése", "Lista nyomatása", Nothing, "eMail üzenet küldése"}, {"Napló", "Szalay lista", "Szűkített lista", "Kérőlapok"}, String.Format("Szalay kód:|{0}|E", SzalayKod), -1, False) With {.CanAddNewNoRef = True}
                    ' The close handler is attached only here, at creation, so a reused instance
                    ' never gets a second subscription.
                    AddHandler CType(NucleusApp.AppForms.OnkocytNaplo, Form).FormClosed, AddressOf NucleusApp.OnkocytNaplo_FormClosed
                    CType(NucleusApp.AppForms.OnkocytNaplo, Control).Show()
                Else
                    CType(NucleusApp.AppForms.OnkocytNaplo, Form).WindowState = FormWindowState.Normal
                    CType(NucleusApp.AppForms.OnkocytNaplo, Control).BringToFront()
                End If
#End Region

#Region "'02' - Patients new medical procedures"
            Case "Btn02", "Btn03", "Btn0301", "Btn0302", "Btn0303", "Btn0304", "Btn0320", "Btn0321"
                ' The digits after "Btn" become the caller id, e.g. "Btn0301" gives "0301", which
                ' is 301, and "Btn02" gives 2. It is stored before the patient search so the
                ' chosen workflow can read it.
                Integer.TryParse(btnName.Substring(3), _CallerID)
                ' The patient search returns a root id. Only a positive value opens a workflow;
                ' any other result leaves everything unchanged.
                Dim PatientRoot As Long = NucleusApp.AppForms.BetegKereso.ShowDlg(False, True)
                If PatientRoot > 0 Then
                    Select Case btnName
                        Case "Btn02"
                            OpenTorzsKartonByRoot(PatientRoot)
                        Case "Btn03", "Btn0301"
                            UjVizsgalatiLap(PatientRoot, Nothing, Nothing)
                        Case "Btn0302"
                            UjEllatas(PatientRoot, "CTMR", Nothing)
                        Case "Btn0303"
                            UjEllatas(PatientRoot, "ELLATAS1", Nothing)
                        Case "Btn0304"
                            ' The call goes through Object, so UjKomplSzures is resolved at run
                            ' time on a new examination sheet created with id 0.
                            Call CObj(New Kartonok.VizsgalatiLap(0, PatientRoot)).UjKomplSzures("SZURES1")
                        Case "Btn0320"
                            UjEset(PatientRoot, "PATO1", Nothing)
                        Case "Btn0321"
                            UjEset(PatientRoot, "FIZIO1", Nothing)
                    End Select
                End If
#End Region

#Region "'03' - EESZT - Compulsory"
            Case "Btn0311", "Btn0399"
                ' One dialog serves both buttons. Btn0311 records the provider's own rapid test,
                ' and Btn0399 searches results; the flag picks both the title and the dialog's
                ' mode.
                Dim isSelfTest As Boolean = (btnName = "Btn0311")
                Using res As New JarvCheck(IIf(isSelfTest, "CoVid'19 gyorsteszt eredmény rögzítése. Csak a (saját) szolgáltató által elvégzett vizsgálat rögzíthető!", "CoVid'19 mikrobiológiai (PCR) valamint gyorsteszt eredmények keresése"), isSelfTest, EESZT)
                    ' The patient-search handler is attached only for the dialog's lifetime and
                    ' removed before the Using block disposes it.
                    AddHandler res.SearchForPatient, AddressOf NucleusApp.PatientSearch
                    res.ShowDialog()
                    RemoveHandler res.SearchForPatient, AddressOf NucleusApp.PatientSearch
                End Using
            Case "Btn0309"
                'Szültemények
                If Not NucleusApp.IsFemina Then Exit Sub
                If NucleusApp.AppForms.Gondozasok Is Nothing Then
                    NucleusApp.AppForms.Gondozasok = New Common.Naplo("Terhesgondozások", False, {"Lezárt várandósságok is"}, True, False, True, False, False, False, {"Új ellátás", "Gondozás lezárás", Nothing, Nothing, "Lista nyomatása"}, Nothing, Nothing, -1, False)
                    AddHandler CType(NucleusApp.AppForms.Gondozasok, Form).FormClosed, AddressOf NucleusApp.Gondozasok_FormClosed
                    CType(NucleusApp.AppForms.Gondozasok, Control).Show()
                Else
                    CType(NucleusApp.AppForms.Gondozasok, System.Windows.Forms.Form).WindowState = FormWindowState.Normal
                    CType(NucleusApp.AppForms.Gondozasok, Control).BringToFront()
                End If
#End Region

#Region "'04' - Create new patient"
            Case "Btn04"
                UjBeteg(0)
#End Region

#Region "'05' - Create new arch. document"
            Case "Btn05"
                UjIrat()
#End Region

#Region "'06' - eDocuments"
            Case "Btn0501"
                If NucleusApp.AppForms.EDocuments Is Nothing Then
                    ' The column titles and the width array are matched by position, so both must
                    ' change together. The title gets a " - nem aktív" suffix when EDOCEnabled is
                    ' false.
                    NucleusApp.AppForms.EDocuments = New Common.TreeNaplo(String.Format("eDokumentum kezelő{0}", IIf(NucleusApp.EDOCEnabled, "", " - nem aktív")), {"", "Iskolai igazolás", ""}, {"Név (szül.dátum)", "Feladó", "Dok. típus", "", "Dátum", "Dok. státusz", "Utolsó áll."}, {27, 9, 20, 0, 15, 12, 15}, True, False, True, {"Dokumentum beküldése", "Dokumentum visszavonása", "Dokumentum nyomatása", Nothing, "Feldolgozás ellenőrzés"}, 1)
                    AddHandler CType(NucleusApp.AppForms.EDocuments, System.Windows.Forms.Form).FormClosed, AddressOf NucleusApp.EDoc_FormClosed
                    CType(NucleusApp.AppForms.EDocuments, Control).Show()
                Else
                    CType(NucleusApp.AppForms.EDocuments, System.Windows.Forms.Form).WindowState = FormWindowState.Normal
                    CType(NucleusApp.AppForms.EDocuments, Control).BringToFront()
                End If
#End Region

#Region "'07' - Prescription"
            Case "Btn0601"
                nedRecept.nedReceptForm.OpenGyKereso()
#End Region

#Region "'07' - EESZT - Compulsory"
            Case "Btn0606"
                EESZTService.OpenSZNYSearch(EESZT)
#End Region

            Case "Btn07"
                'Naptar
                If NucleusApp.AppForms.Naptar Is Nothing Then
                    ' The calendar is already typed as a form, so unlike the other shared windows
                    ' it needs no casts.
                    NucleusApp.AppForms.Naptar = New Common.NaptarForm(Behivo)
                    AddHandler NucleusApp.AppForms.Naptar.FormClosed, AddressOf NaptarW_Closed
                    NucleusApp.AppForms.Naptar.Show()
                Else
                    NucleusApp.AppForms.Naptar.WindowState = FormWindowState.Normal
                    NucleusApp.AppForms.Naptar.BringToFront()
                End If


#Region "'12' - EESZT Connection NINCS HASZNÁLATBAN MÁR"
            Case "Btn12"
                EESZTLogin()
#End Region

#Region "'13' - Backup"
            Case "Btn13"
                ' The backup info display is refreshed only when FullBackup returns True.
                If NucleusApp.FullBackup Then Program.MD.UpdateBackupInfo()

#End Region

#Region "'14' - NAÜ Menu item"
            Case "Btn14"
                ' The NAÜ item reuses the About handler with the same sender and arguments.
                MainMenu_AboutClicked(sender, e)

#End Region


            Case "Btn23"
                Commbutton_ButtonClick()
            Case Else
                Exit Sub
        End Select
    End Sub


    ''' <summary>
    ''' The confirmation text changes when any open form has unsaved changes, because confirming
    ''' discards them.
    ''' </summary>
    Private Sub MainMenu_AppClose(sender As Object, e As EventArgs)
        Dim ans As Boolean
        If NucleusApp.FormMgr.AnyFormChanged Then
            ans = NucleusApplication.ShowYesNoQuestion("Kilépés a programból", "Biztos, hogy mentés nélkül bezár minden ablakot, és kilép a programból?", Nothing)
        Else
            ans = NucleusApplication.ShowYesNoQuestion("Kilépés a programból", "Biztos, hogy ki akar lépni a programból?", Nothing)
        End If

        If ans Then
            If NucleusApp.UseACLs = False Then
                ' The backup check runs only when UseACLs is False.
                Dim LastBackupDate As Date = Today.AddDays(-5)
                ' Both sides are compared as yyyy.MM.dd strings. This fixed-width,
                ' most-significant-first format makes string order match date order, so the
                ' warning shows when the stored LastBackup sorts before the date five days ago.
                If LastBackupDate.ToString("yyyy.MM.dd") > NucleusApp.DBConn.GetConfig("LastBackup") Then
                    NucleusApplication.ShowWarrning("Hiányzó biztonsági mentés",
                    "Az utolsó mentés már több mint 5 napos!!! Kérem a központi számítógépen végezze el a rendszer biztonsági mentését.", Nothing)
                End If
            End If
            ' The layout is saved before JumpOut so the window arrangement is kept for the next
            ' start.
            NucleusApp.SaveLayout()
            NucleusApplication.JumpOut(MainMenu)
        End If
    End Sub

#End Region

#Region "Common menu functions"

    Private Sub MainMenu_AboutClicked(sender As Object, e As EventArgs)
        Using splash As New SplashScreen
            ' An empty commonBinVersion is shown as "NINCS TELEPÍTVE!" instead of a blank version.
            splash.ShowAbout(nedRecept.nedRecept.GetDLLVersion, If(commonBinVersion = "", "NINCS TELEPÍTVE!", commonBinVersion), EESZTService.GetDLLVersion)
        End Using
    End Sub

    Private Sub MainMenu_SetupBtnClicked(sender As Object, e As EventArgs)
        ' Users with UserLevel 0 or below get no settings dialog at all.
        If NucleusApp.LoggedInUser.UserLevel > 0 Then
            Using Opt As New BeallitasokMD
                Opt.ShowDialog()
            End Using

            ' After the dialog, the PUPHA date, user parameters, practice data, archive file and
            ' menu style are reloaded so that changed settings take effect without a restart.
            NucleusApp.PuphaDBDate = CStr(NucleusApp.DBConn.RunScalarQry("SELECT ConfigString From Config WHERE ConfigPar='PUPHA_Dátum'"))
            NucleusApp.LoadUserPars(OrvosAdatok.Nev, "MD")
            NucleusApp.LoadPraxisData(False, OrvosAdatok, Asszisztens, False)
            NucleusApp.SetArchiveFile()

            MainMenu.BarStyle = NucleusApp.GUI.MenuStyle
        End If
    End Sub

#End Region



End Class
