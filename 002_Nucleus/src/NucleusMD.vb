' Connects the main form to the EESZT service: it creates the service, opens the login and query
' windows, and queues or starts EESZT tasks for records shown in tables and forms. Most queue
' calls go to shared EESZTService methods, so they run even before the EESZT instance exists; only
' ProcessTasks and StartAsyncTask need that instance and a passing IsEESZTOK check. Each child
' window is kept in a NucleusApp.AppForms slot, which lets a second open request bring the
' existing window forward. Each window's FormClosed handler detaches its events, disposes it and
' clears its slot, so the next request builds a fresh window. Record status values ("+", "?", "!",
' "X" or empty) decide whether a task is queued, restarted or restarted as failed.
Imports System.ComponentModel
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Common.nedForms
Imports telroZo.Common.Models
Imports telroZo.Common.DataModel
Imports telroZo.Nucleus.nedRecept
Imports telroZo.Nucleus.EESZT
Imports telroZo.Nucleus.NucleusApplication
Imports DevComponents.DotNetBar
Imports telroZo.Nucleus.Common.DataModel.Kartonok
Imports telroZo.Common.nedForms.Controls

Partial Public Class NucleusMD
    ''' <summary>
    ''' Stays Nothing until the first EESZTLogin call, so members that touch the instance either
    ''' check it for Nothing or go through an IsEESZTOK check first.
    ''' </summary>
    Private EESZT As telroZo.Nucleus.EESZT.EESZTService
    ''' <summary>
    ''' Holds a value only while the ERCSND_Click dialog is open.
    ''' </summary>
    Private ERCPS As ERcptSender
    Private CommEnabled As Boolean
    Private _CallerID As Integer
    Private OffLineArchive As String

    Private ReadOnly Property EESZTBCPOn As Boolean
        Get
            ' AndAlso keeps BCPMode from being read before the service has been created.
            Return EESZT IsNot Nothing AndAlso EESZT.BCPMode
        End Get
    End Property

    ''' <summary>
    ''' Turns on test mode when any one of the three config or provider values matches. The EHRDLR
    ''' item and the EESZT menu are enabled only when OTHAzon is exactly six characters long.
    ''' </summary>
    Private Sub EESZTInit()
        If NucleusApp.AppConfigFile = "TST.config" OrElse
            NucleusApp.SzolgaltatoAdatok.OTHAzon = "200087" OrElse
            NucleusApp.SzolgaltatoAdatok.Azonosito = "123456789" Then
            Testing = True
            MainMenu.SetTestMode()
        End If
        If NucleusApp.SzolgaltatoAdatok.OTHAzon.Length = 6 Then
            EHRDLR.Enabled = True
            MainMenu.EnableEESZT(True)
        End If
        NucleusApp.TargetFramework = 45
        EESZTForcedUse = NucleusApp.DBConn.GetConfigTrue("ForceEESZT")
        ' The user ID is passed to the service class only when ACLs are in use.
        If NucleusApp.UseACLs Then telroZo.Nucleus.EESZT.EESZTService.SetUID(NucleusApp.LoggedInUser.UserID)
    End Sub

    ''' <summary>
    ''' The three IsEESZTOK variants differ only in the second and fourth arguments passed to
    ''' EESZTFunctions.IsEESZTOK. This one passes False for both.
    ''' </summary>
    Private Function IsEESZTOK() As Boolean
        Return telroZo.Nucleus.EESZT.EESZTFunctions.IsEESZTOK(EESZT, False, Nothing, False)
    End Function

    ''' <summary>
    ''' Passes the caller's flag and True as the last argument.
    ''' </summary>
    Private Function IsEESZTOK(orvos As Boolean) As Boolean
        Return telroZo.Nucleus.EESZT.EESZTFunctions.IsEESZTOK(EESZT, orvos, Nothing, True)
    End Function

    ''' <summary>
    ''' Same as IsEESZTOK(orvos) except that the last argument is False. The check callers below use
    ''' this variant and give no feedback when it fails.
    ''' </summary>
    Private Function IsEESZTOKSilent(orvos As Boolean) As Boolean
        Return telroZo.Nucleus.EESZT.EESZTFunctions.IsEESZTOK(EESZT, orvos, Nothing, False)
    End Function

    ''' <summary>
    ''' Builds the service only once. Later calls reuse it and only reopen or refocus the login
    ''' window.
    ''' </summary>
    Private Sub EESZTLogin()
        If EESZT Is Nothing Then
            ' Closes any login window left from before the service existed, so the window opened
            ' below is bound to the new instance.
            If NucleusApp.AppForms.EESZTLogin IsNot Nothing Then NucleusApp.AppForms.EESZTLogin.Close()

            CloudLog.SendPraxis(NucleusApp.SzolgaltatoAdatok.Azonosito)
            Dim eesztkeycert As Object = NucleusApp.DBConn.GetConfig("RSAClientCert")
            Dim signingcert As Object = NucleusApp.DBConn.GetConfig("SigningCert")
            ' When SigningCert is non-empty it is passed as the key certificate and the final flag
            ' is True. Otherwise RSAClientCert is passed and the flag is False. The provider code
            ' is passed with an "E" prefix.
            EESZT = New telroZo.Nucleus.EESZT.EESZTService(
                NucleusApp.DBConn.GetConfig("EESZTClientCert"), NucleusApp.LoggedInUser, NucleusApp.UseACLs, "MD",
                                                                "E" + NucleusApp.SzolgaltatoAdatok.OTHAzon,
                                                                NucleusApp.SzolgaltatoAdatok.Azonosito,
                                                                0,
                                                                CStr(IIf(signingcert.Length > 0, signingcert, eesztkeycert)), signingcert.Length > 0)
            AddHandler EESZT.ProgressChanged, AddressOf EESZTProgressHandler
        End If
        OpenLoginDlg()
    End Sub

    ''' <summary>
    ''' Restores and focuses the open login window if there is one. Otherwise it creates a modeless
    ''' window, registers its events and stores it in the shared slot.
    ''' </summary>
    Private Sub OpenLoginDlg()
        If NucleusApp.AppForms.EESZTLogin IsNot Nothing Then
            NucleusApp.AppForms.EESZTLogin.WindowState = FormWindowState.Normal
            NucleusApp.AppForms.EESZTLogin.BringToFront()
        Else
            Dim eesztlogin As New telroZo.Nucleus.EESZT.AuthenticationForm(EESZT, MainMenu, NucleusApp.LoggedInUser.Azonosito)
            NucleusApp.AppForms.EESZTLogin = eesztlogin
            AddHandler eesztlogin.FormClosed, AddressOf eesztLoginDlg_Closed
            AddHandler eesztlogin.MenuClick, AddressOf eesztLoginDlg_MenuClick
            NucleusApp.AppForms.EESZTLogin.Show()
        End If
    End Sub

    Private Sub eesztLoginDlg_MenuClick(sender As Object, e As EventArgs)
        ' Dispatches on the Name of the clicked menu item. A name that matches no case is ignored.
        Select Case CType(sender, ToolStripMenuItem).Name
            Case "ERCPTS" : ERCSND_Click(sender, e)
            Case "EKATQRY" : OpenEHRDlr(1, "")
            Case "EBEUQRY" : OpenEBeutSearch(1, "")
            Case "COVIDSYNC" : ShowInfo("CoVid oltások visszatöltése", "Ez a funkció jelenleg nem elérhető.", Nothing)
        End Select
    End Sub
    ''' <summary>
    ''' Undoes the registrations made in OpenLoginDlg, then clears the slot so OpenLoginDlg builds a
    ''' new window next time.
    ''' </summary>
    Private Sub eesztLoginDlg_Closed(sender As Object, e As EventArgs)
        With CType(NucleusApp.AppForms.EESZTLogin, telroZo.Nucleus.EESZT.AuthenticationForm)
            RemoveHandler .FormClosed, AddressOf eesztLoginDlg_Closed
            RemoveHandler .MenuClick, AddressOf eesztLoginDlg_MenuClick
        End With
        NucleusApp.AppForms.EESZTLogin.Dispose()
        NucleusApp.AppForms.EESZTLogin = Nothing
    End Sub

    Private Sub EHRDLR_Click(sender As Object, e As EventArgs)
        OpenEHRDlr(1, "")
    End Sub

    Private Sub EBEUT_Click(sender As Object, e As EventArgs)
        OpenEBeutSearch(1, "")
    End Sub

    Private Sub DCTRSEL_Click(sender As Object, e As EventArgs)
        SelectDoctor()
    End Sub


    ''' <summary>
    ''' The dialog is modal, so the handlers can be removed and the sender disposed right after
    ''' ShowDialog returns.
    ''' </summary>
    Private Sub ERCSND_Click(sender As Object, e As EventArgs)
        Dim sendhandler As EventHandler = AddressOf telroZo.Nucleus.EESZT.EESZTFunctions.SendEReceptEvnt
        ERCPS = New ERcptSender(EESZT)
        AddHandler ERCPS.RcptSending, sendhandler
        AddHandler ERCPS.RcptClicked, AddressOf ReceptClick
        ERCPS.ShowDialog()
        RemoveHandler ERCPS.RcptSending, sendhandler
        RemoveHandler ERCPS.RcptClicked, AddressOf ReceptClick
        ERCPS.Dispose()
        ERCPS = Nothing
    End Sub


    ''' <summary>
    ''' When the search window is already open, it is only restored and focused, and the taj
    ''' argument is not applied to it.
    ''' </summary>
    Private Sub OpenEBeutSearch(page As Integer, taj As String)
        If NucleusApp.AppForms.EBEUSrc IsNot Nothing Then
            With CType(NucleusApp.AppForms.EBEUSrc, telroZo.Nucleus.EESZT.eBeutSearch)
                .WindowState = FormWindowState.Normal
                .BringToFront()
            End With
        Else
            Dim EBeut As New telroZo.Nucleus.EESZT.eBeutSearch(EESZT, taj)
            NucleusApp.AppForms.EBEUSrc = EBeut
            AddHandler EBeut.ShowRef, AddressOf EBeutSearch_ShowRef
            AddHandler EBeut.SearchForPatient, AddressOf NucleusApp.PatientSearch
            AddHandler EBeut.FormClosed, AddressOf eBeutForm_Closed

            NucleusApp.AppForms.EBEUSrc.Show()
        End If
    End Sub

    ''' <summary>
    ''' Unlike OpenEBeutSearch, an already open window is redirected with SetTAJ, so each call shows
    ''' the requested TAJ and page.
    ''' </summary>
    Private Sub OpenEHRDlr(page As Integer, taj As String)
        If NucleusApp.AppForms.EHRDldr IsNot Nothing Then
            With CType(NucleusApp.AppForms.EHRDldr, telroZo.Nucleus.EESZT.eHRComm)
                .WindowState = FormWindowState.Normal
                .SetTAJ(taj, page)
                .BringToFront()
            End With

        Else
            Dim EHRCom As New telroZo.Nucleus.EESZT.eHRComm(EESZT, taj, page)
            NucleusApp.AppForms.EHRDldr = EHRCom
            AddHandler EHRCom.SearchForPatient, AddressOf NucleusApp.PatientSearch
            AddHandler EHRCom.FormClosed, AddressOf eHRFormW_Closed

            NucleusApp.AppForms.EHRDldr.Show()
        End If
    End Sub

    ''' <summary>
    ''' Detaches every handler added in OpenEBeutSearch, including the shared PatientSearch handler,
    ''' before disposing the window.
    ''' </summary>
    Private Sub eBeutForm_Closed(sender As Object, e As EventArgs)
        With CType(NucleusApp.AppForms.EBEUSrc, telroZo.Nucleus.EESZT.eBeutSearch)
            RemoveHandler .FormClosed, AddressOf eBeutForm_Closed
            RemoveHandler .ShowRef, AddressOf EBeutSearch_ShowRef
            RemoveHandler .SearchForPatient, AddressOf NucleusApp.PatientSearch
        End With
        NucleusApp.AppForms.EBEUSrc.Dispose()
        NucleusApp.AppForms.EBEUSrc = Nothing
    End Sub

    Private Sub eHRFormW_Closed(sender As Object, e As EventArgs)
        With CType(NucleusApp.AppForms.EHRDldr, telroZo.Nucleus.EESZT.eHRComm)
            RemoveHandler .FormClosed, AddressOf eHRFormW_Closed
            RemoveHandler .SearchForPatient, AddressOf NucleusApp.PatientSearch
        End With
        NucleusApp.AppForms.EHRDldr.Dispose()
        NucleusApp.AppForms.EHRDldr = Nothing
    End Sub


    ''' <summary>
    ''' Walks every row, not only the selected one. Each row must be an OltasRec, because the typed
    ''' For Each casts it. Only rows whose status is "+" are queued as "PO" tasks. ProcessTasks runs
    ''' even when nothing was queued.
    ''' </summary>
    Private Sub EESZTQueueProAddOlt(table As nedTableView)
        Dim cntok As Boolean = False
        For Each selected As OltasRec In table.Rows
            If selected.EESZT.Value.ToString = "+" Then
                EESZTService.QueueTask("PO", selected.ID, 0)
                cntok = True
            End If
        Next
        If cntok Then
            ShowInfo("eProfil frissítés",
                     "A kijelölt oltás(ok) eProfilba történő beküldése elkezdődött.",
                     table.FindForm)
        Else
            ShowInfo("eProfil frissítés",
                     "Nincs kijelölve egy oltás sem!",
                     table.FindForm)
        End If
        ProcessTasks()
    End Sub


    ''' <summary>
    ''' Same pattern as EESZTQueueProAddOlt, but for GyogyszerRec rows and "PR" tasks.
    ''' </summary>
    Private Sub EESZTQueueProAddRec(table As nedTableView)
        Dim cntok As Boolean = False
        For Each selected As GyogyszerRec In table.Rows
            If selected.EESZT.Value.ToString = "+" Then
                EESZTService.QueueTask("PR", selected.ID, 0)
                cntok = True
            End If
        Next
        If cntok Then
            ShowInfo("eProfil frissítés",
                     "A kijelölt receptek eProfilba történő beküldése elkezdődött.",
                     table.FindForm)
        Else
            ShowInfo("eProfil frissítés",
                     "Nincs kijelölve egy recept sem!",
                     table.FindForm)
        End If
        ProcessTasks()
    End Sub

    ''' <summary>
    ''' In normal mode, "+" records are queued and "?" records are restarted, and either makes the
    ''' return value True. "!" records only set anyfailed. In resend mode, only "!" records are
    ''' restarted with ReStartFailedTask, and the function always returns False. For example,
    ''' statuses "+", "!", "?" in normal mode give one queue, one restart, a True result and
    ''' anyfailed = True.
    ''' </summary>
    Private Function ProfileUpdate(records As List(Of RecordView), tipus As String, resendfailed As Boolean, ByRef anyfailed As Boolean) As Boolean
        Dim cntok As Boolean = False
        For Each selected As EESZTRec In records
            If Not resendfailed Then
                If selected.EESZT.Value.ToString = "+" Then
                    EESZTService.QueueTask(tipus, selected.ID, 0)
                    cntok = True
                ElseIf selected.EESZT.Value.ToString = "?" Then
                    EESZTService.ReStartTask(tipus, selected.ID)
                    cntok = True
                End If
            End If
            If selected.EESZT.Value.ToString = "!" Then
                If resendfailed Then
                    EESZTService.ReStartFailedTask(tipus, selected.ID)
                Else
                    ' anyfailed is only ever set to True here and never reset, so one flag can
                    ' collect results across several calls.
                    anyfailed = True
                End If
            End If
        Next
        Return cntok
    End Function

    Private Sub EESZTQueueProUpdate(oForm As nedForm)
        Dim cntok As Boolean = False
        ' Here cntok receives the ByRef failure flag from ProfileUpdate, not the count result.
        Dim content As Torzskarton = oForm.Content
        ' VB's Or evaluates all four calls, so every list is queued. OrElse would skip the
        ' remaining lists once one returned True. Both allergy lists use "PA".
        If ProfileUpdate(content.GyAllergiak.Records, "PA", False, cntok) Or
            ProfileUpdate(content.Allergiak.Records, "PA", False, cntok) Or
            ProfileUpdate(content.KronBetegsegek.Records, "PB", False, cntok) Or
            ProfileUpdate(content.KorBetegsegek.Records, "PK", False, cntok) Then
            ShowInfo("eProfil frissítés",
                     "Az egészségügyi profilváltozások beküldése elkezdődött.",
                     oForm)
        Else
            ShowInfo("eProfil frissítés",
                     "Nincs beküldendő profilváltozás!",
                     oForm)
        End If
        ProcessTasks()
        ' The resend question is asked only after the first pass has found at least one "!"
        ' record.
        If cntok Then
            If ShowYesNoQuestion("eProfil frissítés",
                     "Megkísérli a korábbi hibás beküldések újraküldését is?", Nothing) Then
                ProfileUpdate(content.GyAllergiak.Records, "PA", True, cntok)
                ProfileUpdate(content.Allergiak.Records, "PA", True, cntok)
                ProfileUpdate(content.KronBetegsegek.Records, "PB", True, cntok)
                ProfileUpdate(content.KorBetegsegek.Records, "PK", True, cntok)
                ShowInfo("eProfil frissítés",
                         "A hibás eProfil beküldések újraküldése elkezdődött.",
                         oForm)
                ProcessTasks()
            End If
        End If
    End Sub


    Private Sub EESZTQueueKatSend(id As Long)
        EESZTService.QueueTask("KS", id, 0)
        ProcessTasks()
    End Sub

    ''' <summary>
    ''' Queues "KE" only when a "KS" task already exists for the id, and processes only if that
    ''' queue call succeeded.
    ''' </summary>
    Private Sub EESZTQueueKatEndSend(id As Long)
        If EESZTService.EESZTTask("KS", id, True) Then
            If EESZTService.QueueTask("KE", id, 0) Then
                ProcessTasks()
            End If
        End If
    End Sub

    ''' <summary>
    ''' A "!" status restarts the failed "BS" task and an empty status queues a new one. Any other
    ''' status queues nothing. In every case the row is then shown as "+".
    ''' </summary>
    Private Sub EESZTQueueBEUReSend(table As nedTableView)
        Dim trec As TovkuldesRec = table.SelectedRecord
        If trec IsNot Nothing Then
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
            If mrec.EESZT.Value.ToString = "!" Then
                EESZTService.ReStartFailedTask("KS", mrec.ID)
            ElseIf mrec.EESZT.Value.ToString = "" Then
                EESZTService.QueueTask("KS", mrec.ID, 0)
            End If
            ' An "X" status queues a "KE" task and keeps the status. Every other status is changed
            ' to "+".
            If mrec.EESZT.Value.ToString = "X" Then
                EESZTService.QueueTask("KE", mrec.ID, 0)
            Else
                mrec.EESZT.Value = "+"
            End If
            table.RefreshTableRow(mrec)
            ProcessTasks()
        End If
    End Sub

    Private Sub EESZTStarteHRDelete(table As nedTableView)
        Dim mrec As MegjelenesRec = table.SelectedRecord
        ' AndAlso means the service check runs only when a row is selected.
        If mrec IsNot Nothing AndAlso IsEESZTOK(False) Then EESZT.StartAsyncTask("ED", Nothing, mrec.ID, table, False)
    End Sub

    Private Sub EESZTStartKatDelete(table As nedTableView)
        Dim mrec As MegjelenesRec = table.SelectedRecord
        If mrec IsNot Nothing Then
            ' The delete task starts only for a record whose status is "X".
            If mrec.EESZT.Value.ToString = "X" Then
                If IsEESZTOK(False) Then EESZT.StartAsyncTask("KD", Nothing, mrec.ID, table, False)
            End If
        End If
    End Sub

    Private Sub EESZTStartGetProfil(id As Long, ctl As Control, breakglass As Boolean)
        ' When the check fails, ctl must be a WebBrowser, because CType throws for any other
        ' control. A placeholder page is then written into it instead of starting the "PG" task.
        If IsEESZTOK(True) Then
            EESZT.StartAsyncTask("PG", Nothing, id, ctl, breakglass)
        Else
            Dim browser As WebBrowser = CType(ctl, WebBrowser)
            browser.Document.Write("<!DOCTYPE html><html><body style=""background-color: #CCCCCC; font-family: Segoe UI; height: 100%""><div style=""height: 100%; width: 100%;""><p style=""height:100%; display:block; text-align:center; vertical-align:middle"">Az eProfil lekérése nem hajtható végre.</p></div></body></html>")
            browser.Refresh()
        End If
    End Sub

    Private Sub EESZTStartGetProfilAdat(eid As String, ctl As Control)
        ' The confirmation question appears only after the service check passes.
        If IsEESZTOK(True) AndAlso ShowYesNoQuestion("eProfil bejegyzés átvétele",
                                                     "Biztos, hogy szinkonizálja ezt az eProfil bejegyzést a saját rendszerrel?", Nothing) Then
            EESZT.StartAsyncTask("PS", eid, 0, ctl, False)
        End If
    End Sub

    Private Sub EESZTStartDelProfilAdat(eid As String, ver As Long, ctl As Control)
        If IsEESZTOK(True) AndAlso ShowYesNoQuestion("eProfil bejegyzés törlése",
                                                     "Biztos, hogy törli ezt az eProfil bejegyzést az EESZT-ből (a saját rendszert a törlés nem érinti)?", Nothing) Then
            EESZT.StartAsyncTask("PX", eid, ver, ctl, False)
        End If
    End Sub


    ''' <summary>
    ''' The from parameter is not passed on. Only root goes to the "EC" task.
    ''' </summary>
    Private Sub EESZTStarteHRCheck(tl As Control, root As Long, from As Date)
        If IsEESZTOKSilent(True) Then
            EESZT.StartAsyncTask("EC", Nothing, root, tl, False)
        End If
    End Sub


    Private Sub EESZTStartCheckGyKiv(table As nedTableView, root As Long)
        If IsEESZTOKSilent(True) Then
            EESZT.StartAsyncTask("RC", Nothing, root, table, False)
        End If
    End Sub


    ''' <summary>
    ''' When QueueTask returns False, the stored image for the id is deleted and the existing task
    ''' is restarted with the new imgid.
    ''' </summary>
    Private Sub EESZTQueueStructDocSend(name As String, id As Long, imgid As Long)
        If Not EESZTService.QueueTask("XS", id, imgid, 0) Then
            EESZTService.DeleteImage("XS", id)
            EESZTService.ReStartTask("XS", id, imgid)
        End If
        ProcessTasks()
    End Sub

    Private Sub EESZTQueueDocSend(doctype As String, id As Long, imgid As Long)
        If Not EESZTService.QueueTask(doctype, id, imgid, 0) Then
            EESZTService.DeleteImage(doctype, id)
            EESZTService.ReStartTask(doctype, id, imgid)
        End If
        ProcessTasks()
    End Sub

    ''' <summary>
    ''' With interact False the service check is skipped and queuing always happens. A refused queue
    ''' is restarted through the failed-task path, not ReStartTask.
    ''' </summary>
    Private Sub EESZTQueueBeutSend(id As Long, imgid As Long, interact As Boolean)
        If Not interact OrElse IsEESZTOK(True) Then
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

    ''' <summary>
    ''' Processing needs the service instance and a passing check. Queue calls made earlier do not.
    ''' </summary>
    Private Sub ProcessTasks()
        If IsEESZTOK() Then EESZT.ProcessTasks()
    End Sub

    Private Sub ReceptClick(sender As Object, e As EventArgs)
        ' The sender is the clicked ListViewItem. Its Tag carries the receipt id passed to
        ' OpenRecept.
        Dim rcptitem As ListViewItem = sender
        OpenRecept(Nothing, rcptitem.Tag, "", False)
    End Sub

    Private Sub EEESZTRevokeERecept(sender As Object, e As EventArgs)
        Dim rcptitem As ListViewItem = sender
        If IsEESZTOK(True) Then
            ' Only a positive Tag starts the "RR" task. The Tag is then negated, so a repeat click
            ' does nothing. For example, Tag 42 starts the task with 42 and becomes -42, and -42
            ' fails the > 0 test.
            If rcptitem.Tag > 0 Then
                EESZT.StartAsyncTask("RR", Nothing, rcptitem.Tag, rcptitem, False)
                rcptitem.Tag = -1 * rcptitem.Tag
            End If
        End If
    End Sub

    Private Sub GeteHrDoc(caller As Control, id As Long, eid As String, ver As Long)
        If IsEESZTOK(True) Then
            ' The toast is shown on the caller's parent only when a caller is given. The "EG" task
            ' starts either way.
            If caller IsNot Nothing Then ShowToast(caller.Parent, "eHR dokumentum lekérése elindítva...", Nothing)
            EESZT.StartAsyncTask("EG", eid, ver, id, False)
        End If
    End Sub
End Class
