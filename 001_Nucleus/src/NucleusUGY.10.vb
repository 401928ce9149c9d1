' Adds a one-time database schema upgrade to the main form, along with the window and task wiring
' for the shared EESZT service. EESZTLogin creates that service once a database connection test
' succeeds, then opens or re-focuses a single login window. The eHR downloader and e-prescription
' sender windows are opened from menu handlers and drop their event handlers when closed. The
' queue helpers turn row marks ("+", "?", "!", "" or "X") into EESZTService queue entries and then
' call ProcessTasks, which runs the queue only when IsEESZTOK passes; interactive actions start
' async tasks on the EESZT instance directly.
Imports DevComponents.DotNetBar

Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Common.Models
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.EESZT
Imports telroZo.Nucleus.nedRecept

Partial Public Class NucleusUGY

  ''' <summary>
  ''' Set only while ERCSND_Click's modal dialog is open; it is Nothing before and after.
  ''' </summary>
  Private ERCPS As ERcptSender

  Private Sub Upgrade3()
    ' Both suffixes stay empty unless an index database file exists; in that case every table is
    ' placed ON [Adat] and every index ON [Index].
    Dim onTbl As String = ""
    Dim onNcIx As String = ""
    If NucleusApp.DBConn.IndexDBFileExists Then
      onTbl = " ON [Adat]"
      onNcIx = " ON [Index]"
    End If
    ' Every statement runs inside one transaction, so a failure anywhere rolls back all the tables
    ' and indexes together.
    NucleusApp.DBConn.BeginTransaction()
    Dim err As Boolean
    ' err chains through the statements: after the first failed command, every later "If Not err"
    ' skips its command.
    err = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [PUPHAX_TERMEK] ([ID_TERMEK] BIGINT NOT NULL PRIMARY KEY,[ERV_KEZD] DATETIME NOT NULL,[ERV_VEGE] DATETIME NOT NULL,[TTT] NVARCHAR(9) NOT NULL,[NEV] NVARCHAR(255) NOT NULL,[KISZNEV] NVARCHAR(255) NULL,[ISO] NVARCHAR(15) NULL,[HELYETTESITH] TINYINT NULL,[EGYEDI] TINYINT NULL,[OLDALISAG] TINYINT NULL)" & onTbl)
    If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [PUPHAX_TERMEK_ISO] ON [PUPHAX_TERMEK] ([ISO])" & onNcIx)
    If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [PUPHAX_TERMEK_TTT] ON [PUPHAX_TERMEK] ([TTT])" & onNcIx)
    If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [PUPHAX_KATEGTAM] ([ID_KATEGTAM] BIGINT NOT NULL PRIMARY KEY,[TAMALAP_ID] BIGINT NOT NULL,[KATEGORIA] NVARCHAR(1) NOT NULL,[MIN_ELETKOR] TINYINT NULL,[MAX_ELETKOR] TINYINT NULL,[NEM] TINYINT NULL,[KIHI] NVARCHAR(10) NULL,[FELME] NVARCHAR(10) NULL)" & onTbl)
    If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [PUPHAX_KATEGTAM_TAMALAP_ID] ON [PUPHAX_KATEGTAM] ([TAMALAP_ID])" & onNcIx)
    If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [PUPHAX_TAMALAP] ([ID_TAMALAP] BIGINT NOT NULL PRIMARY KEY,[TERMEK_ID] BIGINT NOT NULL,[ERV_KEZD] DATETIME NOT NULL,[ERV_VEGE] DATETIME NOT NULL,[BESOROLAS] INT NULL)" & onTbl)
    If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [PUPHAX_TAMALAP_TERMEK_ID] ON [PUPHAX_TAMALAP] ([TERMEK_ID])" & onNcIx)
    If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [ORVOS] ([ALAPSZAM] NVARCHAR(6) NOT NULL PRIMARY KEY,[EGNEV] NVARCHAR(100) NOT NULL)" & onTbl)
    If err Then
      NucleusApp.DBConn.RollbackTransaction()
      NucleusApplication.ShowError("Adatbázis frissítése", "Az adatbázis frissítése nem sikerült!!!", Nothing)
    Else
      NucleusApp.DBConn.CommitTransaction()
      ' The config marker is written only after a successful commit, so a failed upgrade leaves it
      ' unchanged.
      NucleusApp.DBConn.SetConfig("telroZoTask", "20211021")
    End If
  End Sub

#Region "EESZT"
  Private ReadOnly Property EESZTBCPOn As Boolean
    Get
      ' AndAlso stops BCPMode from being read when the service has not been created yet; the
      ' property then returns False.
      Return EESZT IsNot Nothing AndAlso EESZT.BCPMode
    End Get
  End Property

  Private Sub EESZTInit()
    ' Testing is switched on only for these two fixed identifier values; for any other provider it
    ' is left as it was.
    If NucleusApp.SzolgaltatoAdatok.OTHAzon = "200085" OrElse NucleusApp.SzolgaltatoAdatok.Azonosito = "123456789" Then
      Testing = True
    End If
    ' The eHR menu and the EESZT menus are enabled only when OTHAzon is exactly six characters
    ' long.
    If NucleusApp.SzolgaltatoAdatok.OTHAzon.Length = 6 Then
      EHRDLR.Enabled = True
      MainMenu.EnableEESZT(True)
    End If
    NucleusApp.TargetFramework = 45
  End Sub

  Private Function IsEESZTOK() As Boolean
    ' Passes False, Nothing and False; the overload below differs only in passing orvos and True.
    Return EESZTFunctions.IsEESZTOK(EESZT, False, Nothing, False)
  End Function

  Private Function IsEESZTOK(orvos As Boolean) As Boolean
    Return EESZTFunctions.IsEESZTOK(EESZT, orvos, Nothing, True)
  End Function

  Private Sub EESZTLogin()
    ' When the connection test fails, neither the service nor the login window is created.
    If NucleusApp.DBConn.DBClient.TestConnection() Then
      ' The service is built once and reused, so the ProgressChanged handler is attached only
      ' once.
      If EESZT Is Nothing Then
        Dim uid As String = NucleusApp.DBConn.GetConfig("EESZTUnitID")
        Dim vol As Integer = 0
        ' The unit ID comes from the "EESZTUnitID" config entry and falls back to the provider's
        ' Azonosito when that entry is empty.
        If uid.Length = 0 Then uid = NucleusApp.SzolgaltatoAdatok.Azonosito
        ' vol stays 0 when VolNr does not parse as an integer.
        Integer.TryParse(NucleusApp.AppConfig.VolNr, vol)
        EESZT = New EESZTService(NucleusApp.DBConn.GetConfig("EESZTClientCert"), NucleusApp.LoggedInUser, False, "UGY", "E" & NucleusApp.SzolgaltatoAdatok.OTHAzon, uid, vol, "", False)
        AddHandler EESZT.ProgressChanged, AddressOf EESZTProgressHandler
      End If
      OpenLoginDlg()
    End If
  End Sub

  Private Sub OpenLoginDlg()
    ' Only one login window exists at a time: an open one is restored and brought forward instead
    ' of being recreated.
    If NucleusApp.AppForms.EESZTLogin IsNot Nothing Then
      NucleusApp.AppForms.EESZTLogin.WindowState = FormWindowState.Normal
      NucleusApp.AppForms.EESZTLogin.BringToFront()
    Else
      ' The unit ID is "O" followed by the doctor's PecsetSzam.
      Dim unitid As String = "O" & OrvosAdatok.PecsetSzam
      Dim eesztLoginDlg = New AuthenticationForm(EESZT, MainMenu, unitid)
      NucleusApp.AppForms.EESZTLogin = eesztLoginDlg
      AddHandler eesztLoginDlg.FormClosed, AddressOf eesztLoginDlg_Closed
      AddHandler eesztLoginDlg.MenuClick, AddressOf eesztLoginDlg_MenuClick
      NucleusApp.AppForms.EESZTLogin.Show()
    End If
  End Sub

  Private Sub eesztLoginDlg_MenuClick(sender As Object, e As EventArgs)
    ' Dispatches on the menu item's Name; any other name is ignored.
    Select Case CType(sender, ToolStripMenuItem).Name
      Case "ERCPTS" : ERCSND_Click(sender, e)
      Case "EKATQRY" : OpenEHRDlr(1, "")
      Case Else : Return
    End Select
  End Sub

  Private Sub eesztLoginDlg_Closed(sender As Object, e As EventArgs)
    ' Detaches both handlers, then disposes the form and clears the reference so that the next
    ' OpenLoginDlg builds a fresh window.
    Dim eesztLoginDlg As AuthenticationForm = CType(NucleusApp.AppForms.EESZTLogin, AuthenticationForm)
    RemoveHandler eesztLoginDlg.FormClosed, AddressOf eesztLoginDlg_Closed
    RemoveHandler eesztLoginDlg.MenuClick, AddressOf eesztLoginDlg_MenuClick
    NucleusApp.AppForms.EESZTLogin.Dispose()
    NucleusApp.AppForms.EESZTLogin = Nothing
  End Sub

  Private Sub EHRDLR_Click(sender As Object, e As EventArgs)
    OpenEHRDlr(1, "")
  End Sub

  Private Sub ERCSND_Click(sender As Object, e As EventArgs)
    ' The delegate is kept in a local so the same value is given to AddHandler and RemoveHandler.
    Dim EventHandler As EventHandler = AddressOf EESZTFunctions.SendEReceptEvnt
    ERCPS = New ERcptSender(EESZT)
    AddHandler ERCPS.RcptSending, EventHandler
    AddHandler ERCPS.RcptClicked, AddressOf ReceptClick
    ' ShowDialog blocks, so the handlers are removed and the dialog disposed only after the user
    ' closes it.
    ERCPS.ShowDialog()
    RemoveHandler ERCPS.RcptSending, EventHandler
    RemoveHandler ERCPS.RcptClicked, AddressOf ReceptClick
    ERCPS.Dispose()
    ERCPS = Nothing
  End Sub

  Private Sub OpenEHRDlr(page As Integer, Optional ByVal taj As String = "")
    ' A window that is already open is reused: SetTAJ moves it to the given taj and page instead
    ' of creating a second one.
    If NucleusApp.AppForms.EHRDldr IsNot Nothing Then
      With DirectCast(NucleusApp.AppForms.EHRDldr, eHRComm)
        .WindowState = FormWindowState.Normal
        .SetTAJ(taj, page)
        .BringToFront()
      End With
    Else
      Dim ehrForm As New eHRComm(EESZT, taj, page)
      NucleusApp.AppForms.EHRDldr = ehrForm
      AddHandler ehrForm.SearchForPatient, AddressOf NucleusApp.PatientSearch
      AddHandler ehrForm.Closed, AddressOf eHRFormW_Closed
      NucleusApp.AppForms.EHRDldr.Show()
    End If
  End Sub

  Private Sub eHRFormW_Closed(sender As Object, e As EventArgs)
    ' Unhooks the same two handlers OpenEHRDlr attached, then disposes the window and clears the
    ' slot.
    With DirectCast(NucleusApp.AppForms.EHRDldr, eHRComm)
      RemoveHandler .Closed, AddressOf eHRFormW_Closed
      RemoveHandler .SearchForPatient, AddressOf NucleusApp.PatientSearch
    End With
    NucleusApp.AppForms.EHRDldr.Dispose()
    NucleusApp.AppForms.EHRDldr = Nothing
  End Sub

#Region "Tasks"

  Private Sub EESZTQueueProAddOlt(table As nedTableView)
    Dim qupd As Boolean = False
    ' Every row is scanned, and only rows marked "+" are queued as "PO" tasks; ProcessTasks runs
    ' even when none were queued.
    For Each oltasrowv As OltasRec In table.Rows
      If oltasrowv.EESZT.Value.ToString = "+" Then
        EESZTService.QueueTask("PO", oltasrowv.ID, 0)
        qupd = True
      End If
    Next
    If qupd Then
      NucleusApplication.ShowInfo("eProfil frissítés", "A kijelölt oltás(ok) eProfilba történő beküldése elkezdődött.", table.FindForm)
    Else
      NucleusApplication.ShowInfo("eProfil frissítés", "Nincs kijelölve egy oltás sem!", table.FindForm)
    End If
    ProcessTasks()
  End Sub

  Private Sub EESZTQueueProAddRec(table As nedTableView)
    Dim qupd As Boolean = False
    ' Same as EESZTQueueProAddOlt, but queues "PR" tasks for prescription rows.
    For Each gyogyrowv As GyogyszerRec In table.Rows
      If gyogyrowv.EESZT.Value.ToString = "+" Then
        EESZTService.QueueTask("PR", gyogyrowv.ID, 0)
        qupd = True
      End If
    Next
    If qupd Then
      NucleusApplication.ShowInfo("eProfil frissítés", "A kijelölt receptek eProfilba történő beküldése elkezdődött.", table.FindForm)
    Else
      NucleusApplication.ShowInfo("eProfil frissítés", "Nincs kijelölve egy recept sem!", table.FindForm)
    End If
    ProcessTasks()
  End Sub

  ''' <summary>
  ''' Normal mode queues rows marked "+", restarts rows marked "?" and only flags "!" rows through
  ''' anyfailed. Resend mode restarts only "!" rows and returns False. Example: marks "+", "!" and
  ''' "?" with resendfailed False queue two tasks, return True and set anyfailed; with True, only
  ''' the "!" row is restarted. anyfailed is never cleared here, so the caller must initialise it.
  ''' </summary>
  Private Function ProfileUpdate(records As List(Of RecordView), tipus As String, resendfailed As Boolean, ByRef anyfailed As Boolean) As Boolean
    Dim qupd As Boolean = False
    For Each rowv As EESZTRec In records
      If Not resendfailed Then
        If rowv.EESZT.Value.ToString = "+" Then
          EESZTService.QueueTask(tipus, rowv.ID, 0)
          qupd = True
        ElseIf rowv.EESZT.Value.ToString = "?" Then
          EESZTService.ReStartTask(tipus, rowv.ID)
          qupd = True
        End If
      End If
      If rowv.EESZT.Value.ToString = "!" Then
        If resendfailed Then
          EESZTService.ReStartFailedTask(tipus, rowv.ID)
        Else
          anyfailed = True
        End If
      End If
    Next
    Return qupd
  End Function

  Private Sub EESZTQueueKatSend(id As Long)
    EESZTService.QueueTask("KS", id, 0)
    ProcessTasks()
  End Sub

  Private Sub EESZTQueueBEUReSend(table As nedTableView)
    ' Does nothing when no row is selected.
    Dim trec As TovkuldesRec = table.SelectedRecord
    If trec IsNot Nothing Then
      ' "!" restarts the failed task and "" queues a new one; any other mark queues nothing, yet
      ' the row is still shown as "+".
      If trec.EESZT.Value.ToString = "!" Then
        EESZTService.ReStartFailedTask("BS", trec.ID)
      ElseIf trec.EESZT.Value.ToString = "" Then
        EESZTService.QueueTask("BS", trec.ID, 0)
      End If
      trec.EESZT.Value = "+"
      table.RefreshTableRow(trec)
      ProcessTasks()
    End If
  End Sub

  Private Sub EESZTQueueKatReSend(table As nedTableView)
    Dim mrec As MegjelenesRec = table.SelectedRecord
    If mrec IsNot Nothing Then
      ' Handled like EESZTQueueBEUReSend, except that a row marked "X" also queues a "KE" task and
      ' keeps its "X" mark instead of becoming "+".
      If mrec.EESZT.Value.ToString = "!" Then
        EESZTService.ReStartFailedTask("KS", mrec.ID)
      ElseIf mrec.EESZT.Value.ToString = "" Then
        EESZTService.QueueTask("KS", mrec.ID, 0)
      End If
      If mrec.EESZT.Value.ToString = "X" Then
        EESZTService.QueueTask("KE", mrec.ID, 0)
      Else
        mrec.EESZT.Value = "+"
      End If
      table.RefreshTableRow(mrec)
      ProcessTasks()
    End If
  End Sub

  Private Sub EESZTStartKatDelete(table As nedTableView)
    Dim mrec As MegjelenesRec = table.SelectedRecord
    ' Runs only for a selected row marked "X" and only when the service check passes; the table is
    ' handed to the task as its target.
    If mrec IsNot Nothing AndAlso mrec.EESZT.Value.ToString = "X" AndAlso IsEESZTOK(False) Then
      EESZT.StartAsyncTask("KD", Nothing, mrec.ID, table, False)
    End If
  End Sub

  Private Sub EESZTStartGetProfil(id As Long, ctl As Control, breakglass As Boolean)
    If IsEESZTOK(True) Then
      EESZT.StartAsyncTask("PG", Nothing, id, ctl, breakglass)
    Else
      ' When the check fails, ctl must be a WebBrowser; a fixed HTML notice is written into it in
      ' place of the profile.
      Dim WebBr As WebBrowser = ctl
      WebBr.Document.Write("<!DOCTYPE html><html><body style=""background-color: #CCCCCC; font-family: Segoe UI; height: 100%""><div style=""height: 100%; width: 100%;""><p style=""height:100%; display:block; text-align:center; vertical-align:middle"">Az eProfil lekérése nem hajtható végre.</p></div></body></html>")
      WebBr.Refresh()
    End If
  End Sub

  Private Sub EESZTStartGetProfilAdat(eid As String, ctl As Control)
    ' Requires both the doctor-level check and the user's confirmation; the version argument is
    ' fixed at 0 here.
    If IsEESZTOK(True) AndAlso
      NucleusApplication.ShowYesNoQuestion("eProfil bejegyzés átvétele", "Biztos, hogy szinkonizálja ezt az eProfil bejegyzést a saját rendszerrel?", Nothing) Then
      EESZT.StartAsyncTask("PS", eid, 0L, ctl, False)
    End If
  End Sub

  Private Sub EESZTStartDelProfilAdat(eid As String, ver As Long, ctl As Control)
    ' Needs the same check and confirmation as above, but passes the entry's version to the "PX"
    ' task.
    If IsEESZTOK(True) AndAlso
      NucleusApplication.ShowYesNoQuestion("eProfil bejegyzés törlése", "Biztos, hogy törli ezt az eProfil bejegyzést az EESZT-ből (a saját rendszert a törlés nem érinti)?", Nothing) Then
      EESZT.StartAsyncTask("PX", eid, ver, ctl, False)
    End If
  End Sub

  Private Sub EESZTStarteHRCheck(tl As Control, root As Long, from As Date)
  End Sub

  Private Sub EESZTStartCheckGyKiv(table As nedTableView)
  End Sub

  Private Sub EESZTQueueDocSend(id As Long, imgid As Long)
    ' When QueueTask returns False, the stored image for that task is deleted and the task is
    ' restarted with the new imgid.
    If Not EESZTService.QueueTask("ES", id, imgid, 0) Then
      EESZTService.DeleteImage("ES", id)
      EESZTService.ReStartTask("ES", id, imgid)
    End If
    ProcessTasks()
  End Sub

  Private Sub EESZTQueueBeutSend(id As Long, imgid As Long)
    ' Unlike EESZTQueueDocSend, nothing is queued when the check fails, and a rejected queue
    ' attempt goes through ReStartFailedTask.
    If IsEESZTOK(True) Then
      If Not EESZTService.QueueTask("BS", id, imgid, 0) Then
        EESZTService.DeleteImage("BS", id)
        EESZTService.ReStartFailedTask("BS", id, imgid)
      End If
      ProcessTasks()
    End If
  End Sub

  Private Sub EESZTDeleteTask(tasktype As String, id As Long)
    EESZTService.DeleteTask(tasktype, id)
  End Sub

  Private Function EESZTTaskExits(tasktype As String, id As Long) As Boolean
    Return EESZTService.EESZTTask(tasktype, id, False)
  End Function

  Private Sub ProcessTasks()
    ' Queue helpers add tasks even when this check fails; only running them is skipped.
    If IsEESZTOK() Then
      EESZT.ProcessTasks()
    End If
  End Sub

#End Region

#Region "Recept"

  Private Sub ReceptClick(sender As Object, e As EventArgs)
    Dim lvtem As ListViewItem = CType(sender, ListViewItem)
    ' The list item's Tag holds the prescription ID, which is converted to Long before the
    ' prescription is opened.
    OpenRecept(Nothing, CLng(lvtem.Tag), "", False)
  End Sub

  Private Sub GeteHrDoc(caller As Control, id As Long, eid As String, ver As Long)
    If IsEESZTOK(True) Then
      ' The toast appears only when a caller control is given; id is passed as the task's fourth
      ' argument.
      If caller IsNot Nothing Then NucleusApplication.ShowToast(caller.Parent, "eHR dokumentum lekérése elindítva...", Nothing)
      EESZT.StartAsyncTask("EG", eid, ver, id, False)
    End If
  End Sub

  Private Sub EEESZTRevokeERecept(sender As Object, e As EventArgs)
    Dim lvtem As ListViewItem = CType(sender, ListViewItem)
    ' DirectCast requires Tag to hold a boxed Long.
    Dim receptid As Long = DirectCast(lvtem.Tag, Long)
    If IsEESZTOK(True) AndAlso receptid > 0 Then
      EESZT.StartAsyncTask("RR", Nothing, receptid, lvtem, False)
      ' After the task starts, the ID is negated (for example 42 becomes -42), so a repeated click
      ' fails the receptid > 0 test and does not revoke it twice.
      lvtem.Tag = -1L * receptid
    End If
  End Sub

#End Region

#End Region

End Class
