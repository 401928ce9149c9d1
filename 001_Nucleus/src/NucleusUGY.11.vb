' Wires the application's main menu bar and reacts to EESZT task progress events. The constructor
' sets DPI scaling, shows the splash screen and subscribes the menu's events. MainMenu_BtnClicked
' routes each ribbon button by its command or control name to a dialog, a window or an action.
' EESZTProgressHandler maps a finished task's type and RefId to an already open form and recolors,
' reloads or updates that form's status display. Forms that are not open are skipped, so task
' results only change what is currently on screen.
Imports DevComponents.DotNetBar
Imports telroZo.Common.Ribbon
Imports telroZo.Common.nedFORMS
Imports telroZo.Common.nedFORMS.Controls
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.Common.DataModel.Ambulans
Imports telroZo.Nucleus.Common.DataModel.Kartonok
Imports telroZo.Nucleus.Common.nedReports
Imports telroZo.Nucleus.EESZT
Imports telroZo.Nucleus.EESZT.EESZTService
Imports telroZo.Nucleus.nedRecept

Partial Public Class NucleusUGY

  ''' <summary>
  ''' Cached reference to the application singleton, used by every handler below for forms, database
  ''' access and user data.
  ''' </summary>
  Private ReadOnly NucleusApp As NucleusApplication = NucleusApplication.NucleusApp
  ''' <summary>
  ''' Passed to FertozoJelentesForm; nothing shown here sets it to True.
  ''' </summary>
  Private Testing As Boolean = False
  ''' <summary>
  ''' e.TaskType picks the kind of record, e.RefId identifies it, and e.Result carries the outcome:
  ''' negative values mark an error and 1 marks success. Every branch first looks for the matching
  ''' open form and does nothing further if there is none.
  ''' </summary>
  Private Sub EESZTProgressHandler(sender As Object, e As EESZTTaskEventArgs)
    Select Case e.TaskType
      Case "ES"
        ' RefId is converted through its string form to Long because the form manager keys open
        ' documents by Long ID.
        Dim doc As RTFDocument = NucleusApp.FormMgr.FindForm(FormManager.FormTypes.RTFDocument, CLng(e.RefId.ToString))
        If doc Is Nothing Then Exit Select
        doc.SetEESZTRes(e.Result < 0)
      Case "BS"
        ' The Karton form is keyed by the document's Parent, not by RefId; if the query returns
        ' Nothing, the If turns it into 0 and FindForm is asked for ID 0.
        Dim karF As nedForm = NucleusApp.FormMgr.FindForm(FormManager.FormTypes.Karton, CLng(If(NucleusApp.DBConn.RunScalarQry("SELECT Parent FROM Dokumentumok WHERE ID=" & e.RefId.ToString), 0)))
        If karF IsNot Nothing Then
          CType(karF.Content, VizsgalatiLap).LoadTovkuldLista(Nothing)
        End If
        Dim doc As RTFDocument = NucleusApp.FormMgr.FindForm(FormManager.FormTypes.RTFDocument, CLng(e.RefId.ToString))
        If doc Is Nothing Then Exit Select
        doc.SetEESZTRes(e.Result < 0)
      Case "KS"
        Dim karF As nedForm = NucleusApp.FormMgr.FindForm(FormManager.FormTypes.Karton, e.RefId)
        If karF IsNot Nothing Then
          VizsgalatiLap.SetEESZTStatus(karF.FindPanel("BETEGFORGNAPLO"), e.Result)
        End If
        ' A successful KS task queues a follow-up KE task for the same RefId. ProcessTasks then
        ' runs the queue, whatever the result was.
        If e.Result = 1 Then
          QueueTask("KE", e.RefId, 0)
        End If
        ProcessTasks()

      ' Each code uses its own query to find the Karton RecordID, plus a panel name (PNev) and a
      ' table control name (CNev). The table row is then located by RefId below.
      Case "PO", "PK", "PB", "PR", "PA" 'KARTON OLTAS/DIAG/GYÓGYSZER/ALLERGIA
        Dim KarId As Long = 0
        Dim PNev As String = ""
        Dim CNev As String = ""
        Select Case e.TaskType
          Case "PA"
            KarId = CLng(If(NucleusApp.DBConn.RunScalarQry("SELECT TOP(1) K.RecordID FROM XMLSD X INNER JOIN Kartonok K ON K.ROOT=X.PID AND (K.Type Like 'Törzs%' OR K.TYPE='AmbulansBetegKarton') AND X.XID=" & e.RefId.ToString), 0))
            PNev = "ALLERGIAK"
            ' For allergies the Flag selects between two tables on the same panel: 1 for the drug
            ' table, anything else for the other one.
            If e.Flag = 1 Then
              CNev = "_GYOGYSZ_ALLERGIAK"
            Else
              CNev = "_ALT_ALLERGIAK"
            End If
          Case "PO"
            KarId = CLng(If(NucleusApp.DBConn.RunScalarQry("SELECT REF FROM XMLSD WHERE XID=" & e.RefId.ToString), 0))
            PNev = "OLTASOK"
            CNev = "OLTASOK"
          Case "PB", "PK"
            KarId = CLng(If(NucleusApp.DBConn.RunScalarQry("SELECT TOP(1) K.RecordID FROM DIAG D INNER JOIN Kartonok K ON K.ROOT=D.PID AND (K.Type Like 'Törzs%' OR K.TYPE='AmbulansBetegKarton') AND D.DID=" & e.RefId.ToString), 0))
            If e.TaskType = "PB" Then
              PNev = "KRON_BETEGSEGEK"
              CNev = "_KRONBET"
            Else
              PNev = "KOR_BETEGSEGEK"
              CNev = "_KORBET"
            End If
          Case "PR"
            KarId = CLng(If(NucleusApp.DBConn.RunScalarQry("SELECT TOP(1) K.RecordID FROM Receptek R INNER JOIN Kartonok K ON K.ROOT=R.Root AND (K.Type Like 'Törzs%' OR K.TYPE='AmbulansBetegKarton') AND R.RecordID=" & e.RefId.ToString), 0))
            PNev = "ALL.GYOGYSZEREK"
            CNev = "_ALL_GYOGYSZEREK"
        End Select
        ' KarId stays 0 when the lookup found nothing, so normally no form matches and the branch
        ' ends here.
        Dim Kart As nedForm = NucleusApp.FormMgr.FindForm(FormManager.FormTypes.Karton, KarId)
        If Kart Is Nothing Then Exit Select

        Dim Tab As nedTableView = CType(Kart.FindPanel(PNev).GetControl(CNev, False), nedTableView)

        ' Linear scan; only the first row whose ID equals RefId is updated.
        For Each TabR As EESZTRec In Tab.Rows
          If TabR.ID = e.RefId Then
            'Sor megtalálva
            If e.Result = -1 Then
              'EESZT hiba
              TabR.EESZT.BackColor = Color.Red
              TabR.EESZT.Value = "!"
            ElseIf e.Result = 1 Then
              'EESZT OK'
              TabR.EESZT.BackColor = Color.Green
              TabR.EESZT.Value = "X"
            End If
            ' The white foreground is set even when Result is neither -1 nor 1, in which case the
            ' background and value stay as they were.
            TabR.EESZT.ForeColor = Color.White
            Tab.RefreshTableRow(TabR)
            Exit For
          End If
        Next

      Case "RS"
        ' The columns are read by position: index 1 (RecordID) is the row key in the form's table
        ' and index 2 (Parent) is the Karton form ID.
        Dim Recept As Object() = NucleusApp.DBConn.RunSqlToRow("SELECT Root, RecordID, Parent, Nap FROM Receptek WHERE ID=" + e.RefId.ToString())
        If Recept IsNot Nothing Then
          Dim root As Long = CLng(Recept(0))
          Dim rid As Long = CLng(Recept(1))
          Dim parid As Long = CLng(Recept(2))

          Dim Rform As nedForm = NucleusApp.FormMgr.FindForm(FormManager.FormTypes.Karton, parid)
          If Rform IsNot Nothing Then
            Dim GyTab As nedTableView = DirectCast(Rform.Content, VizsgalatiLap).AkutGyogyszerek.Table
            Dim GyR As GyogyszerRec = GyTab.FindRecord(rid)
            If GyR IsNot Nothing Then
              ' The prescription's display value is refreshed before the status color is applied.
              Gyogyszereles.SetFelirValue(GyR, parid)
              ' Unlike the P* branch, any negative result counts as an error here: Result -2 turns
              ' this cell red but leaves a P* cell uncolored.
              If e.Result < 0 Then
                'EESZT hiba
                GyR.EESZT.BackColor = Color.Red
              ElseIf e.Result = 1 Then
                'EESZT OK'
                GyR.EESZT.BackColor = Color.Green
              End If
              GyR.EESZT.ForeColor = Color.White
              GyTab.RefreshTableRow(GyR)
            End If
          End If
          ' ERCPS is updated even when the Karton form holding the prescription is not open.
          If ERCPS IsNot Nothing Then
            ERCPS.SetStatus(e.RefId, e.Result)
          End If
        End If

      ' On logout the login window is hidden but kept, and the EESZT reference is cleared.
      Case "R"
        'Logout
        If NucleusApp.AppForms.EESZTLogin IsNot Nothing Then
          NucleusApp.AppForms.EESZTLogin.Visible = False
        End If
        EESZT = Nothing
    End Select
  End Sub
  Public Sub New()
    ' The scale is DpiX relative to 96, so a 144 DPI screen gives 144 / 96 = 1.5 and 96 DPI gives
    ' exactly 1.
    Using gf As Graphics = SplashScreen.CreateGraphics()
      NucleusApp.GUI.DPIScale = If(gf.DpiX <> 96, gf.DpiX / 96, 1)
    End Using
    SplashScreen.Show()
    ' Update forces the splash screen to paint now, because the rest of startup runs on the UI
    ' thread before messages are pumped.
    SplashScreen.Update()
    AddHandler MainMenu.FormLoaded, AddressOf MainMenu_FormLoaded
    AddHandler MainMenu.AppClose, AddressOf MainMenu_AppClose
    AddHandler MainMenu.AboutClicked, AddressOf MainMenu_AboutClicked
    AddHandler MainMenu.SetupBtnClicked, AddressOf MainMenu_SetupBtnClicked
    AddHandler MainMenu.OnLineHelpClicked, AddressOf MainMenu_OnLineHelpClicked
    AddHandler MainMenu.VerzioinfoClicked, AddressOf MainMenu_VerzioinfoClicked
    AddHandler MainMenu.AnyButtonClicked, AddressOf MainMenu_BtnClicked

    ' The two TAJ items become a submenu of TAJELL, which is added to the menu bar together with
    ' UGYTERV.
    TAJELL.SubItems.AddRange(New BaseItem() {TAJELL_OFF, TAJELL_STATUS})
    AddHandler TAJELL_OFF.Click, AddressOf TAJELL_OFF_Click
    AddHandler TAJELL_STATUS.Click, AddressOf TAJCheckStatus_Click
    MainMenu.AddCommItems({TAJELL, UGYTERV})
    ' UserList holds mixed object types: Orvos entries supply the doctor names and plain strings
    ' supply the second list.
    AddHandler UGYTERV.Click, Sub() Call New UgyeletTerv(UserList.OfType(Of Orvos)().Select(Function(o) o.Nev).ToList(), UserList.OfType(Of String)().ToList()).Show()
  End Sub
  Private Sub MainMenu_BtnClicked(sender As Object, e As EventArgs)

    Dim btn As String
    If TypeOf sender Is ButtonItem Then
      ' For ribbon buttons, the name of the attached command takes precedence over the item's own
      ' name. Any other sender is assumed to be a Control.
      btn = If(CType(sender, ButtonItem).Command?.Name, CType(sender, ButtonItem).Name)
    Else
      btn = DirectCast(sender, Control).Name
    End If
    Select Case btn
      Case "TDBtn2"
        Dim Doc As RTFDocument = NucleusApp.LaunchRTFDoc("rtf_dornyil", 1, NucleusApp.TempRef, 0L, OrvosAdatok, "DÖR rendelkezések felülbírálása nyilatkozat", False)
        Doc.Show()
      Case "Btn0311", "Btn0399" 'bővített covid-19 keresés
        ' Both buttons open the same dialog; Btn0311 selects the restricted recording mode and its
        ' caption.
        Dim bcsakr As Boolean = (btn = "Btn0311")
        Using covid19 As New JarvCheck(If(bcsakr, "CoVid'19 gyorsteszt eredmény rögzítése. Csak a (saját) szolgáltató által elvégzett vizsgálat rögzíthető!", "CoVid'19 mikrobiológiai (PCR) valamint gyorsteszt eredmények keresése"), bcsakr, EESZT)
          AddHandler covid19.SearchForPatient, AddressOf NucleusApp.PatientSearch
          covid19.ShowDialog()
          ' The handler is detached once the modal dialog returns, so the dialog no longer
          ' references the search handler.
          RemoveHandler covid19.SearchForPatient, AddressOf NucleusApp.PatientSearch
        End Using
      Case "Btn0104"
        'Statisztikák
        Using statF As New Statisztikak(True)
          statF.ShowDialog()
          statF.Dispose()
        End Using
      Case "Btn0105"
        'Fertozo betegsegek bejelentese
        Using fertBejF As New FertozoJelentesForm(If(NucleusApp.LoggedInUser.UserLevel = 3, NucleusApp.LoggedInUser.RepresentedOrvos, NucleusApp.LoggedInUser.OrvosInfo.PecsetSzam), Testing)
          fertBejF.ShowDialog()
          fertBejF.Dispose()
        End Using
      Case "Btn0108"
        ' Three guards run in order before reports can open: demo mode, the all-zero registration
        ' number and an e-Jelentés window that is still open.
        If NucleusApp.DemoMode Then
          MsgBox("A program demó módban fut!" & vbCrLf & "Demó módban a jelentéskészítés funkció nem használható!", MsgBoxStyle.Information, "Jelentések")
          Exit Sub
        End If
        If NucleusApp.SzolgaltatoAdatok.NyilvTartSzam = "00000000" Then
          MsgBox("Az Ön licenszével a jelentéskészítés funkció nem használható!", MsgBoxStyle.Information, "Jelentések")
          Exit Sub
        End If
        If NucleusApp.AppForms.EJelentes IsNot Nothing Then
          MsgBox("Az e-Jelentés ablak még nyitva van." & vbCrLf & "Az ablakot be kell zárni mielőtt új jelentéseket készíthetne!", MsgBoxStyle.Information, "Jelentések")
          Exit Sub
        End If
        'EJELUser eJelentés felhasználó
        'EJELPwd eJelentés jelszó
        Dim EJelF As New Jelentesek(True, EJELUser, EJELPwd, False)
        EJelF.ShowDialog()
        EJelF.Dispose()
      Case "Btn02"
      Case "Btn03"
        ' Users above level 2 and restricted sessions cannot start a new examination sheet; 0L
        ' asks for a new one rather than an existing record.
        If NucleusApp.LoggedInUser.UserLevel > 2 Then
          MsgBox("Asszisztensi belépéssel nem lehet új vizsgálati lapot kezdeni!", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Alacsony jogosultsági szint")
          Exit Sub
        End If
        If NucleusApp.Restricted Then
          MsgBox("A rendszerhez való hozzáférése korlátozásra került! Nem lehet új vizsgálati lapot nyittani!", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Korlátozott felhasználás")
          Exit Sub
        End If
        UjVizsgalatiLap(0L)
      Case "Btn04"
        ' The call log window is created once and reused while the field holds it; a later click
        ' restores and raises it instead of opening another.
        If HivasNaploW Is Nothing Then
          HivasNaploW = New CallLog
          AddHandler HivasNaploW.FormClosed, AddressOf HivasNaploW_Closed
          HivasNaploW.Show()
        Else
          HivasNaploW.WindowState = FormWindowState.Normal
          HivasNaploW.BringToFront()
        End If
      Case "Btn05"
        UjIrat()
      Case "Btn0601"
        nedReceptForm.OpenGyKereso()
      Case "Btn0606"
        OpenSZNYSearch(EESZT)
      Case "Btn07"
        ' Same single-instance pattern as the call log, stored on AppForms.
        If NucleusApp.AppForms.Naptar Is Nothing Then
          NucleusApp.AppForms.Naptar = New NaptarForm(Nothing)
          AddHandler NucleusApp.AppForms.Naptar.FormClosed, AddressOf NaptarW_Closed
          NucleusApp.AppForms.Naptar.Show()
        Else
          NucleusApp.AppForms.Naptar.WindowState = FormWindowState.Normal
          NucleusApp.AppForms.Naptar.BringToFront()
        End If
      Case "Btn12"
        EESZTLogin()
      Case "Btn13"
        ' Backup info is refreshed only when the full backup reports success.
        If NucleusApp.FullBackup() Then
          Program.UGY.UpdateBackupInfo()
        End If
      Case "Btn14"
        MainMenu_AboutClicked(sender, e)
    End Select
  End Sub
  Private Sub MainMenu_AppClose(sender As Object, e As EventArgs)
    Dim ans As Boolean

    ' The question warns about unsaved changes only when some open form has changed.
    If NucleusApp.FormMgr.AnyFormChanged Then
      ans = NucleusApplication.ShowYesNoQuestion("Kilépés a programból", "Biztos, hogy mentés nélkül bezár minden ablakot, és kilép a programból?", Nothing)
    Else
      ans = NucleusApplication.ShowYesNoQuestion("Kilépés a programból", "Biztos, hogy ki akar lépni a programból?", Nothing)
    End If
    If ans Then
      ' Zero-padded year.month.day strings sort in the same order as the dates they represent, so
      ' this string comparison checks whether the last backup is older than five days.
      Dim mystr As String = Today.AddDays(-5).ToString("yyyy.MM.dd")
      If mystr > NucleusApp.DBConn.GetConfig("LastBackup") Then
        ' The warning does not cancel the exit.
        NucleusApplication.ShowWarrning("Hiányó biztonsági mentések", "Az utolsó mentés már több mint 5 napos!!! Kérem a központi számítógépen végezze el a rendszer biztonsági mentését.", Nothing)
      End If
      ' The layout is saved before JumpOut ends the application through the menu bar.
      NucleusApp.SaveLayout()
      NucleusApplication.JumpOut(MainMenu)
    End If
  End Sub

  Private Sub MainMenu_AboutClicked(sender As Object, e As EventArgs)
    Dim dll_ver As String = telroZo.Nucleus.nedRecept.nedRecept.GetDLLVersion()
    Dim dllEESZT_ver As String = EESZTService.GetDLLVersion()
    Dim LogoF As New SplashScreen
    Dim binver As String
    ' An empty version string is shown as a not-installed message instead.
    If commonBinVersion = "" Then
      binver = "NINCS TELEPÍTVE!"
    Else
      binver = commonBinVersion
    End If
    LogoF.ShowAbout(dll_ver, binver, dllEESZT_ver)
    LogoF.Dispose()
  End Sub

  Private Sub MainMenu_SetupBtnClicked(sender As Object, e As EventArgs)
    ' Only users above level 0 can open the settings dialog.
    If NucleusApp.LoggedInUser.UserLevel > 0 Then
      'Saját adatok csak dokinak/ügyvezetőnek
      Using BeallitasokF As New BeallitasokUGY
        BeallitasokF.ShowDialog()
        BeallitasokF.Dispose()
      End Using
      ' After the dialog closes, values it may have changed are reloaded: the PUPHA date, the user
      ' parameters, the licence, the archive file and the menu style.
      NucleusApp.PuphaDBDate = CStr(NucleusApp.DBConn.RunScalarQry("SELECT ConfigString From Config WHERE ConfigPar='PUPHA_Dátum'"))
      NucleusApp.LoadUserPars(OrvosAdatok.Nev, "UGY")
      LoadAndSetLicence()
      NucleusApp.SetArchiveFile()
      MainMenu.BarStyle = NucleusApp.GUI.MenuStyle
    End If
  End Sub
#Region "Service"
  ''' <summary>
  ''' Items added to the menu bar's communication group by the constructor.
  ''' </summary>
  Private ReadOnly TAJELL As New ButtonItem("TAJELL", "TAJ ellenőrzés")
  Private ReadOnly TAJELL_OFF As New ButtonItem("TAJELL_OFF", "TAJ ellenőrzés ideiglenesen leállítva")
  Private ReadOnly TAJELL_STATUS As New ButtonItem("TAJELL_STATUS", "TAJ ellenőrzés státusza")
  Private ReadOnly EHRDLR As New ButtonItem("EHRDLR", "EESZT eKatalógus és eHR Dokumentum keresés")
  Private ReadOnly UGYTERV As New ButtonItem("UGYTERV", "Ügyeleti beosztás tervezése")
#End Region
#Region "Minde"
  ''' <summary>
  ''' The menu bar title is shown together with the assembly version.
  ''' </summary>
  Friend MainMenu As New NucleusMenubar("Nucleus GP (Ügyelet)", My.Application.Info.Version.ToString())

  Friend OpenFileDialog As New OpenFileDialog
  Friend FolderBrowserDialog As New FolderBrowserDialog
  Friend BeutContextMenu As ContextMenu = Nothing

  Friend commonBinVersion As String = ""
  ''' <summary>
  ''' Credentials passed as-is to the e-Jelentés reports dialog.
  ''' </summary>
  Friend EJELUser As String
  Friend EJELPwd As String

  Friend OrvosAdatok As New Orvos("", "")
  Friend ReceptFormat As Integer = 2009
  Friend Asszisztens As String = ""
  Friend Ugyeletvezeto As New Orvos("", "")
  Friend UgyeletTipus As String = "0"
  ''' <summary>
  ''' Holds Orvos objects and plain strings side by side; consumers filter it by type with OfType.
  ''' </summary>
  Friend UserList As New List(Of Object)
#End Region
End Class
