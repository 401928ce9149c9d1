' Routes main-menu clicks and handles the application's exit, About and settings menu actions for
' the partial NucleusGP class. MainMenu_BtnClicked reads a name from the clicked item and
' dispatches on it. Each case either shows a modal dialog and disposes it, or opens a modeless
' window held in a NucleusApp.AppForms field, or first asks for a patient through
' BetegKereso.ShowDlg and continues only for an ID above zero. MainMenu_AppClose checks unsaved
' forms, backup age and pending EESZT tasks before saving the layout and quitting.
' MainMenu_SetupBtnClicked reloads configuration-dependent state once the settings dialog closes.
Imports System.IO.Compression
Imports System.Xml
Imports DevComponents.Collections
Imports DevComponents.DotNetBar
Imports telroZo.Nucleus
Imports telroZo.Nucleus.EESZT
Imports telroZo.Nucleus.Common
Imports telroZo.Common
Imports DevComponents.DotNetBar.Controls
Imports System.Drawing.Printing
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus.nedRecept
Partial Public Class NucleusGP

#Region "Módosítva"

#End Region

#Region "Módosítva"
    ''' <summary>
    ''' Shared click handler for menu items and plain controls; the Select Case key is a name, so
    ''' renaming a button or command silently disconnects its action.
    ''' </summary>
    Private Sub MainMenu_BtnClicked(ByVal sender As Object, ByVal e As System.EventArgs)
        ' A ButtonItem bound to a Command is identified by the command's name, and an unbound
        ' ButtonItem by its own name; any other sender is cast to Control and identified by its
        ' Name.
        Dim btnname As String = If(TypeOf (sender) Is ButtonItem, If(CType(sender, ButtonItem).Command?.Name, CType(sender, ButtonItem).Name), CType(sender, Control).Name)
        Select Case btnname
            Case "TDBtn2"   'DÖR nyilatkozat
                Dim f = NucleusApp.LaunchRTFDoc("rtf_dornyil", 1, NucleusApp.TempRef, 0, OrvosAdatok, "DÖR rendelkezések felülbírálása nyilatkozat", False)
                f.Show()
            Case "TDBtn3"   'TAJ Ellenőrzés
                ' Needs an active form because the TAJ is looked up from that form's ExtraID; an
                ' empty TAJ ends the case without calling the TAJ console.
                If NucleusApp.FormMgr.ActiveForm Is Nothing Then Return
                Dim TAJ = NucleusApp.GetTAJ(NucleusApp.FormMgr.ActiveForm.ExtraID)
                If TAJ.Length <= 0 Then Return
                NucleusApp.AppForms.TAJKonzol?.CheckTAJ(TAJ, NucleusApp.FormMgr.ActiveForm)
            Case "Btn0104"  'Statisztikák
                Dim StatForm As New Statisztikak(False)
                StatForm.ShowDialog()
                StatForm.Dispose()
            Case "Btn0105"  'Fertőző betegségek
                Dim ID As String
                ' At user level 3 the ID comes from RepresentedOrvos instead of the logged-in
                ' user's own PecsetSzam.
                If NucleusApp.LoggedInUser.UserLevel = 3 Then   'Helyettesítés miatt
                    ID = NucleusApp.LoggedInUser.RepresentedOrvos
                Else
                    ID = NucleusApp.LoggedInUser.OrvosInfo.PecsetSzam
                End If
                Dim FJ As New FertozoJelentesForm(ID, Testing)
                ' The JelentesSent handler is attached only while the modal dialog is open, and it
                ' is detached before Dispose so the form keeps no reference to this handler.
                AddHandler FJ.JelentesSent, AddressOf FertozoJelentesSent
                FJ.ShowDialog()
                RemoveHandler FJ.JelentesSent, AddressOf FertozoJelentesSent
                FJ.Dispose()
            Case "Btn0106"  'Indikátorok
                Dim IndForm As New Indikator
                IndForm.ShowDialog()
                IndForm.Dispose()
            Case "Btn0108"  'Jelentések
                Dim JelForm As New Jelentesek(False, EJELUser, EJELPwd, False)
                JelForm.ShowDialog()
                JelForm.Dispose()
            Case "Btn0109"  'Praxiskozösség
                ' Single-instance window: the AppForms field being Nothing decides whether a new
                ' Naplo is built, loaded with the practice data and shown, or the existing window
                ' is restored from minimised and brought to the front.
                If NucleusApp.AppForms.Praxiskoz Is Nothing Then
                    NucleusApp.AppForms.Praxiskoz = New Naplo("Praxisközösség - tevékenység kimutatás", False, {"", "", "", "Részletes lista"}, True, False, False, False, True, False, {Nothing, Nothing, Nothing, Nothing, "Lista nyomatása", "Jelentés- készítés", Nothing, Nothing, ".xls"}, Nothing, Nothing, 1, True)
                    NucleusApp.AppForms.Praxiskoz.Praxis(OrvosAdatok.PecsetSzam, EESZT?.UnitID)
                    AddHandler NucleusApp.AppForms.Praxiskoz.FormClosed, AddressOf NucleusApp.Praxiskoz_FormClosed
                    NucleusApp.AppForms.Praxiskoz.Show()
                Else
                    NucleusApp.AppForms.Praxiskoz.WindowState = FormWindowState.Normal
                    NucleusApp.AppForms.Praxiskoz.BringToFront()
                End If

            Case "Btn02"  'Beteg keresés
                ' A returned ID of zero or less means no patient was chosen, so nothing is opened.
                Dim ID = NucleusApp.AppForms.BetegKereso.ShowDlg(False)
                If ID > 0 Then OpenTorzsKartonByRoot(ID)
            Case "Btn03"  'Új vizsgálati lap
                ' The permission check runs before the patient search, so a user without rights
                ' never sees the search dialog.
                If Not CheckVLAPPermissions() Then Return
                Dim ID = NucleusApp.AppForms.BetegKereso.ShowDlg(False)
                If ID > 0 Then UjVizsgalatiLap(ID)
            Case "Btn0304"  'Komplex szűrés
                Dim ID = NucleusApp.AppForms.BetegKereso.ShowDlg(False)
                If ID <= 0 Then Return
                ' Takes the newest SZURES1 karton of this patient whose DATEOPEN starts with the
                ' current year and month as six digits; a null result becomes 0, meaning there is
                ' none.
                Dim sr1ID As Long = If(NucleusApp.DBConn.RunScalarQry($"SELECT Top(1) RecordID FROM Kartonok WHERE ROOT={ID} AND [Type]='SZURES1' AND DATEOPEN Like '{Date.Now:yyyyMM}%' ORDER BY DATEOPEN DESC"), 0)
                If sr1ID > 0 Then
                    If NucleusApplication.ShowYesNoQuestion("Komplex szűrés", "A betegnek van már korábbi szűrővizsgálata ebben a hónapban. Megnyitja azt?", Nothing) Then
                        ' Opening the existing screening returns early; declining the question
                        ' falls through and creates a new one.
                        OpenKarton(sr1ID)
                        Return
                    End If
                End If
                ' Reached when there is no screening this month or the user chose not to open it.
                Call New Common.DataModel.Kartonok.VizsgalatiLap(0, ID).UjKomplSzures("SZURES1")
            Case "Btn0307"  'Új laborlap
                Dim ID = NucleusApp.AppForms.BetegKereso.ShowDlg(False)
                If ID > 0 Then UjKisLabor(ID)
            Case "Btn0308"  'Eü vélemény feljegyzés
                Dim ID = NucleusApp.AppForms.BetegKereso.ShowDlg(False)
                If ID > 0 Then UjERendelesFeljegyzes(ID)
            Case "Btn0309" 'Gyorstesztek
                ' Same single-instance pattern as the other AppForms windows; only the FormClosed
                ' handler differs.
                If NucleusApp.AppForms.Indikatorok Is Nothing Then
                    NucleusApp.AppForms.Indikatorok = New Indikatorok
                    AddHandler NucleusApp.AppForms.Indikatorok.FormClosed, AddressOf NucleusApp.Indikatorok_FormClosed
                    NucleusApp.AppForms.Indikatorok.Show()
                Else
                    NucleusApp.AppForms.Indikatorok.WindowState = FormWindowState.Normal
                    NucleusApp.AppForms.Indikatorok.BringToFront()
                End If
            Case "Btn0310"  'COVID követés
                If NucleusApp.AppForms.CoVidGond Is Nothing Then
                    NucleusApp.AppForms.CoVidGond = New Naplo("CoVid'19 követés", False, {"CoVid gyanú", "Igazolt fertőzés", "", "Lezárt esetek is"}, True, False, False, False, True, False, {"Új státuszlap", "Eset törlés", Nothing, Nothing, "Lista nyomatása"}, Nothing, Nothing, 2, False)
                    AddHandler NucleusApp.AppForms.CoVidGond.FormClosed, AddressOf NucleusApp.CoVidGond_FormClosed
                    NucleusApp.AppForms.CoVidGond.Show()
                Else
                    NucleusApp.AppForms.CoVidGond.WindowState = FormWindowState.Normal
                    NucleusApp.AppForms.CoVidGond.BringToFront()
                End If
            Case "Btn0311", "Btn0399" 'Gyorstesztek
                ' Both buttons open the same JarvCheck dialog; Btn0311 turns on result recording,
                ' while Btn0399 only searches.
                Dim CreateRes As Boolean = btnname = "Btn0311"
                Using EV = New JarvCheck(If(CreateRes, "CoVid'19 gyorsteszt eredmény rögzítése. Csak a (saját) szolgáltató által elvégzett vizsgálat rögzíthető!", "CoVid'19 mikrobiológiai (PCR) valamint gyorsteszt eredmények keresése"), CreateRes, EESZT)
                    AddHandler EV.SearchForPatient, AddressOf NucleusApp.PatientSearch
                    EV.ShowDialog()
                    RemoveHandler EV.SearchForPatient, AddressOf NucleusApp.PatientSearch
                End Using
            Case "Btn0401", "Btn0402", "Btn0403"  'Új saját beteg, Új ambuláns beteg, Visszajelentette
                ' New patients can be created only when Workplacecode is "1"; every other
                ' workplace gets a warning and the whole handler exits.
                If NucleusApp.AppConfig.Workplacecode <> "1" Then
                    NucleusApp.ShowWarrning("Új paciens", "Új beteg felvétele csak a fő rendelésen lehetséges!<br/>Az alárendelt rendeléseken az új paciensek kartonjai a szinkronizáció során töltődnek le.", Nothing)
                    Exit Sub
                End If
                If btnname = "Btn0401" Then ' OrCSBtn0401'SajatBeteg
                    ' The form to launch is not hard-coded: its resource name and version are read
                    ' from the Config row UjSajatBeteg, and a missing row or a form that fails to
                    ' launch ends the case.
                    Dim data = NucleusApp.DBConn.RunSqlToRow("SELECT ResourceName,Version FROM Config WHERE Configpar='UjSajatBeteg'")
                    If data Is Nothing Then Exit Sub
                    Dim ujform = NucleusApp.LaunchForm(data(0), CInt(data(1)), 0, 0, False)
                    If ujform Is Nothing Then Exit Sub
                    ujform.HideControl("BtnPrint", True)
                    ujform.HideControl("REGIORVOS", True)
                    Dim pnl1 = ujform.FindPanel("REGISZTER")
                    ' Registration and record dates are prefilled with today's date in yyyy.MM.dd
                    ' format, but only on panels the form actually contains; Initialized is called
                    ' after this prefilling.
                    If pnl1 IsNot Nothing Then pnl1.SetControlValue("BEJELENT_IDO", Today.ToString("yyyy.MM.dd"))
                    Dim pnl2 = ujform.FindPanel("TORZSKARTON")
                    If pnl2 IsNot Nothing Then pnl2.SetControlValue("TORZSKART_KITOLT", Today.ToString("yyyy.MM.dd"))
                    ujform.Initialized()
                ElseIf btnname = "Btn0402" Then ' OrCSBtn0402'AmbulansBeteg
                    Dim data = NucleusApp.DBConn.RunSqlToRow("SELECT ResourceName,Version FROM Config WHERE Configpar='UjAmbulansBeteg'")
                    If data Is Nothing Then Exit Sub
                    Dim ujform = NucleusApp.LaunchForm(data(0), CInt(data(1)), 0, 0, False)
                    If ujform Is Nothing Then Exit Sub
                    ujform.HideControl("BtnPrint", True)
                    ujform.Initialized()

                Else ' OrCSBtn0403'Visszajelentette
                    Dim BetID As Long = NucleusApp.AppForms.BetegKereso.ShowDlg(True)
                    If BetID <= 0 Then Exit Sub
                    ' String.Format turns a null scalar into an empty string, so the comparison
                    ' cannot fail on a missing row.
                    If String.Format("{0}", NucleusApp.DBConn.RunScalarQry($"SELECT RecordKey FROM Data WHERE ID={BetID}")) = "Ambuláns" Then
                        NucleusApp.ShowWarrning("Ambuláns beteg átvétele", "Az ambuláns betegek saját betegként való felvételét a beteg törzskartonjáról kezdeményezze!", Nothing)
                        Exit Sub
                    End If
                    ' The _KIJELENT_JC attribute of the patient's XML decides eligibility: "3" and
                    ' an empty value both stop here, and any other value continues to the TAJ
                    ' check.
                    Dim cobStaus As String = XmlFunctions.GetXMLAttribute(CStr(NucleusApp.DBConn.RunScalarQry($"SELECT XML FROM Data WHERE ID={BetID}")), "_KIJELENT_JC")
                    If cobStaus = "3" Then
                        NucleusApp.ShowWarrning("Elhunyt beteg", "A kiválasztott beteg elhunytként szerepel az adatbázisban. A visszajelentés nem lehetséges!", Nothing)
                        Exit Sub
                    ElseIf cobStaus = "" Then
                        NucleusApp.ShowWarrning("Saját beteg", "A kiválasztott beteg nincs kijelentve. A visszajelentés nem lehetséges!", Nothing)
                        Exit Sub
                    End If
                    ' Finds the TAJ in the SzemAdatok XML (quotes doubled for SQL), then reads
                    ' STATUS of a Törzskarton karton linked to that TAJ; with no match the value
                    ' defaults to 2 and passes, while a status such as 1 gives 1 < 2 and blocks
                    ' the action.
                    If CDbl(CStr(If(NucleusApp.DBConn.RunScalarQry($"SELECT K.STATUS FROM Kartonok K INNER JOIN TAJ T ON T.Root=K.Root AND K.Type Like 'Törzskarton%' AND T.TAJ='{If(XmlFunctions.GetXMLAttribute(NucleusApp.DBConn.GetDataXML($"Root={BetID} AND RecordType='SzemAdatok'"), "TAJSZAM"), "").Replace("'", "''")}'"), CObj(2D)))) < 2D Then
                        NucleusApp.ShowWarrning("Saját beteg", "A kiválasztott betegnek van kijelentetlen törzskatonja is. A visszajelentés nem lehetséges!", Nothing)
                        Exit Sub
                    End If
                    ' Runs only after every block above (deceased, not deregistered, open base
                    ' record) has been passed.
                    Ujrafelvétel(BetID)
                End If
            Case "Btn05"  'Új irat
                UjIrat()
            Case "Btn0501"  'CÍR dokumentumok
                If NucleusApp.AppForms.EDocuments Is Nothing Then
                    ' The title gets a suffix when EDOCEnabled is false; the seven column headers
                    ' line up with the seven widths, so the blank header gets width 0.
                    NucleusApp.AppForms.EDocuments = New TreeNaplo($"eDokumentum kezelő{IIf(NucleusApp.EDOCEnabled, "", " - nem aktív")}",
                    New String() {"Vezetői alkalmasságik", "Iskolai igazolás", ""}, New String() {"Név (szül.dátum)", "Feladó", "Dok. típus", "", "Dátum", "Dok. státusz", "Utolsó áll."},
                    New Integer() {27, 9, 20, 0, 15, 12, 15}, True, False, True, {"Dokumentum beküldése", "Dokumentum visszavonása", "Dokumentum nyomatása", Nothing, "Feldolgozás ellenőrzés"},
                    1)
                    AddHandler NucleusApp.AppForms.EDocuments.FormClosed, AddressOf NucleusApp.EDoc_FormClosed
                    NucleusApp.AppForms.EDocuments.Show()
                Else
                    NucleusApp.AppForms.EDocuments.WindowState = FormWindowState.Normal
                    NucleusApp.AppForms.EDocuments.BringToFront()
                End If
            Case "Btn0601"  'Gy-keresés
                nedReceptForm.OpenGyKereso()
            Case "Btn0606"  'NEAK szoc.nyt.
                EESZTService.OpenSZNYSearch(EESZT)
            Case "Btn07"    'Naptár
                If NucleusApp.AppForms.Naptar Is Nothing Then
                    NucleusApp.AppForms.Naptar = New NaptarForm(Nothing)
                    AddHandler NucleusApp.AppForms.Naptar.FormClosed, AddressOf NaptarW_Closed
                    NucleusApp.AppForms.Naptar.Show()
                Else
                    NucleusApp.AppForms.Naptar.WindowState = FormWindowState.Normal
                    NucleusApp.AppForms.Naptar.BringToFront()
                End If
            Case "Btn12"    'EESZT login
                EESZTLogin()
            Case "Btn13"    'Teljes mentés
                ' UpdateBackupInfo runs only when FullBackup reports success.
                If NucleusApp.FullBackup Then UpdateBackupInfo()
            Case "Btn14"    'Névjegy
                MainMenu_AboutClicked(sender, e)
            Case "Btn23"    'System könyvtár
                Commbutton_ButtonClick()
        End Select
    End Sub

    ''' <summary>
    ''' Exit handler: the question's wording depends on whether any open form has unsaved changes,
    ''' and a No answer leaves the program running untouched.
    ''' </summary>
    Private Sub MainMenu_AppClose(sender As System.Object, e As System.EventArgs)
        Dim Ans As Boolean
        If NucleusApp.FormMgr.AnyFormChanged Then
            Ans = NucleusApplication.ShowYesNoQuestion("Kilépes a programból", "Biztos, hogy mentés nélkül bezár minden ablakot, és kilép a programból?", Nothing)
        Else
            Ans = NucleusApplication.ShowYesNoQuestion("Kilépés a programból", "Biztos, hogy ki akar lépni a programból?", Nothing)
        End If
        If Ans Then
            Dim dres As eTaskDialogResult
            ' Both sides use the fixed-width yyyy.MM.dd format, so comparing the strings orders
            ' them like dates; a LastBackup earlier than today minus five days triggers the
            ' warning.
            If Today.AddDays(-5).ToString("yyyy.MM.dd") > NucleusApp.DBConn.GetConfig("LastBackup") Then  'Nem volt mentés több mint 5 napja
                dres = NucleusApplication.ShowWarrning("Hiányzó biztonsági mentés", "Az utolsó mentés már <b>több mint 5 napos</b>!!!<br/>Kérem a központi számítógépen végezze el a rendszer biztonsági mentését!", New Command() {MainMenu.TDBtn1}, Nothing)
            End If
            ' Only a Yes result from the backup warning, which offers the TDBtn1 command, skips
            ' the rest of the exit sequence.
            If dres <> eTaskDialogResult.Yes Then  'Ellenkező esetben leállítottuk az ablakot, (önmentés után)
                ' Unfinished EESZT tasks only produce a warning; they do not stop the exit.
                If Not EESZTService.AllTasksFinished Then
                    NucleusApplication.ShowWarrning("EESZT kommunikációk", "Néhány EESZT kommunikációs feladat még nincs végrehajtva!<br/>Kérem figyeljen arra, hogy a kötelezően teljesítendő adatszolgáltatások az előírt határidőn belül végrehajtásra kerüljenek!", Nothing)
                End If
                ' The layout is saved before JumpOut so it is stored while the main menu still
                ' exists.
                NucleusApp.SaveLayout()
                NucleusApplication.JumpOut(MainMenu)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Gathers the signing and EESZT DLL version strings and shows them in a modal About screen; an
    ''' empty commonBinVersion is shown as a not-installed notice.
    ''' </summary>
    Private Sub MainMenu_AboutClicked(sender As Object, e As EventArgs)
        Dim SignDLLVer As String = telroZo.Nucleus.nedRecept.nedRecept.GetDLLVersion
        Dim EESZTDLLVer As String = EESZTService.GetDLLVersion
        Dim aw As New SplashScreen()
        aw.ShowAbout(SignDLLVer, If(commonBinVersion = "", "NINCS TELEPÍTVE!", commonBinVersion), EESZTDLLVer)
        aw.Dispose()
    End Sub

    ''' <summary>
    ''' Users at level 0 or below cannot open settings; the dialog is disposed by Using before
    ''' anything is reloaded.
    ''' </summary>
    Private Sub MainMenu_SetupBtnClicked(ByVal sender As Object, ByVal e As System.EventArgs)
        If NucleusApp.LoggedInUser.UserLevel <= 0 Then Exit Sub
        Using bf = New BeallitasokGP
            bf.ShowDialog()
        End Using
        ' Everything after the dialog reloads state the settings may have changed: the PUPHA date,
        ' user parameters, practice data, archive file and menu style.
        NucleusApp.PuphaDBDate = NucleusApp.DBConn.GetConfig("PUPHA_Dátum")
        ' User parameters are loaded under the logged-in user's doctor name, or under
        ' OrvosAdatok.Nev when that name is empty.
        NucleusApp.LoadUserPars(IIf(String.IsNullOrEmpty(NucleusApp.LoggedInUser.OrvosInfo.Nev), OrvosAdatok.Nev, NucleusApp.LoggedInUser.OrvosInfo.Nev), "GP")
        NucleusApp.LoadPraxisData(True, OrvosAdatok, Asszisztens, False)
        NucleusApp.SetArchiveFile()
        MainMenu.BarStyle = NucleusApp.GUI.MenuStyle
    End Sub
#End Region

End Class
