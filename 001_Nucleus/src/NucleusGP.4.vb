' Connects the main form to the EESZT service. It creates the service and its login window, and it
' keeps one instance each of the eHR and eBeutaló search windows in NucleusApp.AppForms. User
' actions become EESZT work in one of two ways: queued tasks marked through the static
' EESZTService methods, or immediate calls to EESZT.StartAsyncTask that carry a short task-type
' string and the control or record involved. Queueing methods end with ProcessTasks, which runs
' the queue only when IsEESZTOK succeeds. The EESZT field is set only in EESZTLogin, and the
' StartAsyncTask calls here check IsEESZTOK before using it.
Imports DevComponents.DotNetBar
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Common
Imports telroZo.Common.Models
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.EESZT
Imports telroZo.Nucleus.nedRecept


Partial Public Class NucleusGP

    ''' <summary>
    ''' Fills an RTF template from the document's own report panel. The control words are read
    ''' first, CollectFormData builds values for them using the document's title and IDs, and then
    ''' both lists go to ReplaceControlWords together.
    ''' </summary>
    Private Sub RtfSablonCallBack(sender As Object, e As EventArgs)
        Dim doc As RTFDocument = DirectCast(sender, RTFDocument)
        Dim controlWords As List(Of String) = doc.GetControlWords()
        Dim values As String() = CollectFormData(doc.GetReportPanel(), controlWords, doc.Title, doc.RecordID, doc.RootID, doc.ParentID)
        doc.ReplaceControlWords(controlWords, values)
    End Sub

    ''' <summary>
    ''' Reads as False when the service has not been created yet, so callers can test BCP mode
    ''' before login without a null check.
    ''' </summary>
    Private ReadOnly Property EESZTBCPOn As Boolean
        Get
            Return EESZT IsNot Nothing AndAlso EESZT.BCPMode
        End Get
    End Property

#Region "EESZTkezd"
    ''' <summary>
    ''' Test mode turns on for the test config file or for one of a few specific provider
    ''' identifiers. The EESZT menu items are enabled only when OTHAzon is exactly six characters
    ''' long; for any other length they are left as they were.
    ''' </summary>
    Private Sub EESZTInit()
        If NucleusApp.AppConfigFile = "TST.config" OrElse NucleusApp.SzolgaltatoAdatok.OTHAzon = "200085" OrElse NucleusApp.SzolgaltatoAdatok.OTHAzon = "200086" OrElse NucleusApp.SzolgaltatoAdatok.Azonosito = "123456789" Then
            Testing = True
            MainMenu.SetTestMode()
        End If
        If NucleusApp.SzolgaltatoAdatok.OTHAzon.Length = 6 Then
            EHRDLR.Enabled = True
            ERCSND.Enabled = True
            MainMenu.EnableEESZT(True)
        End If

        NucleusApp.TargetFramework = 45
    End Sub

    ''' <summary>
    ''' The three variants differ only in the doctor flag and the last argument to
    ''' EESZTFunctions.IsEESZTOK. This one and the Silent variant pass False as the last argument;
    ''' IsEESZTOK(orvos) passes True.
    ''' </summary>
    Private Function IsEESZTOK() As Boolean
        Return EESZTFunctions.IsEESZTOK(EESZT, False, Nothing, False)
    End Function
    Private Function IsEESZTOK(orvos As Boolean) As Boolean
        Return EESZTFunctions.IsEESZTOK(EESZT, orvos, Nothing, True)
    End Function
    Private Function IsEESZTOKSilent(orvos As Boolean) As Boolean
        Return EESZTFunctions.IsEESZTOK(EESZT, orvos, Nothing, False)
    End Function

    ''' <summary>
    ''' Nothing happens when the database connection test fails. The service is built only on the
    ''' first successful call; later calls reuse it and just bring up the login dialog.
    ''' </summary>
    Private Sub EESZTLogin()
        If NucleusApp.DBConn.DBClient.TestConnection() Then
            If EESZT Is Nothing Then
                Dim UnitID As String = NucleusApp.DBConn.GetConfig("EESZTUnitID", NucleusApp.LoggedInUser.Praxis)
                ' Closing an existing login window fires eesztLoginDlg_Closed, which clears the
                ' AppForms slot, so OpenLoginDlg below builds a fresh dialog bound to the new
                ' service.
                If NucleusApp.AppForms.EESZTLogin IsNot Nothing Then NucleusApp.AppForms.EESZTLogin.Close()
                ' An empty configured unit ID falls back to the provider's Azonosito.
                If UnitID.Length = 0 Then UnitID = NucleusApp.SzolgaltatoAdatok.Azonosito
                CloudLog.SendPraxis(UnitID)
                EESZT = New EESZTService(NucleusApp.DBConn.GetConfig("EESZTClientCert", NucleusApp.LoggedInUser.Praxis), NucleusApp.LoggedInUser, False, "GP", "E" & NucleusApp.SzolgaltatoAdatok.OTHAzon, UnitID, NucleusApp.LoggedInUser.Praxis, "", False)
                ' The progress handler is attached only here, inside the one-time creation branch,
                ' so it is never added twice.
                AddHandler EESZT.ProgressChanged, AddressOf EESZTProgressHandler
            End If

            OpenLoginDlg()
        End If

    End Sub

    ''' <summary>
    ''' Keeps a single login window: an existing one is restored and brought to the front. Otherwise
    ''' a new one is stored in AppForms before Show, and its closed and menu-click events are
    ''' hooked; eesztLoginDlg_Closed removes those handlers.
    ''' </summary>
    Private Sub OpenLoginDlg()
        If NucleusApp.AppForms.EESZTLogin IsNot Nothing Then
            NucleusApp.AppForms.EESZTLogin.WindowState = FormWindowState.Normal
            NucleusApp.AppForms.EESZTLogin.BringToFront()
        Else
            Dim eesztLoginDlg As New AuthenticationForm(EESZT, MainMenu, NucleusApp.LoggedInUser.Azonosito)
            NucleusApp.AppForms.EESZTLogin = eesztLoginDlg
            AddHandler DirectCast(eesztLoginDlg, Form).FormClosed, AddressOf eesztLoginDlg_Closed
            AddHandler eesztLoginDlg.MenuClick, AddressOf eesztLoginDlg_MenuClick
            NucleusApp.AppForms.EESZTLogin.Show()
        End If
    End Sub

    ''' <summary>
    ''' Dispatches on the menu item's Name. The sender must be a ToolStripMenuItem or the cast
    ''' throws. Unknown names are ignored, and COVIDSYNC only shows a notice.
    ''' </summary>
    Private Sub eesztLoginDlg_MenuClick(sender As Object, e As EventArgs)
        Dim menuItem As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
        Select Case menuItem.Name
            Case "ERCPTS"
                ERCSND_Click(sender, e)
            Case "EKATQRY"
                OpenEHRDlr(1, "")
            Case "EBEUQRY"
                OpenEBeutSearch(1, "")
            Case "COVIDSYNC"
                NucleusApplication.ShowInfo("CoVid oltások visszatöltése", "Ez a funkció jelenleg nem elérhető.", Nothing)
        End Select

    End Sub

    ''' <summary>
    ''' Works through the AppForms slot rather than the sender. It unhooks both handlers, disposes
    ''' the form and clears the slot so the next OpenLoginDlg creates a new window.
    ''' </summary>
    Private Sub eesztLoginDlg_Closed(sender As Object, e As EventArgs)
        With DirectCast(NucleusApp.AppForms.EESZTLogin, AuthenticationForm)
            RemoveHandler DirectCast(NucleusApp.AppForms.EESZTLogin, Form).FormClosed, AddressOf eesztLoginDlg_Closed
            RemoveHandler DirectCast(NucleusApp.AppForms.EESZTLogin, AuthenticationForm).MenuClick, AddressOf eesztLoginDlg_MenuClick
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

    ''' <summary>
    ''' The send dialog is modal and rebuilt on every click. After ShowDialog returns, both handlers
    ''' are removed, the dialog is disposed and ERCPS is cleared, so nothing from it outlives this
    ''' call.
    ''' </summary>
    Private Sub ERCSND_Click(sender As Object, e As EventArgs)
        Dim sendHandler As EventHandler = AddressOf EESZTFunctions.SendEReceptEvnt
        ERCPS = New ERcptSender(EESZT)
        AddHandler ERCPS.RcptSending, sendHandler
        AddHandler ERCPS.RcptClicked, AddressOf ReceptClick
        ERCPS.ShowDialog()
        RemoveHandler ERCPS.RcptSending, sendHandler
        RemoveHandler ERCPS.RcptClicked, AddressOf ReceptClick
        ERCPS.Dispose()
        ERCPS = Nothing
    End Sub

    ''' <summary>
    ''' Single-instance eHR window. An open one is restored and given the new TAJ and page;
    ''' otherwise a new window is registered in AppForms and its patient-search and closed events
    ''' are hooked. The menu handlers call this with page 1 and an empty TAJ.
    ''' </summary>
    Private Sub OpenEHRDlr(page As Integer, taj As String)
        If NucleusApp.AppForms.EHRDldr IsNot Nothing Then
            With DirectCast(NucleusApp.AppForms.EHRDldr, eHRComm)
                NucleusApp.AppForms.EHRDldr.WindowState = FormWindowState.Normal
                .SetTAJ(taj, page)
                .BringToFront()
            End With
        Else
            Dim eHRform As New eHRComm(EESZT, taj, page)
            NucleusApp.AppForms.EHRDldr = eHRform
            AddHandler eHRform.SearchForPatient, AddressOf NucleusApp.PatientSearch
            AddHandler DirectCast(eHRform, telroZo.Common.nedForms.nedForm).FormClosed, AddressOf eHRFormW_Closed
            NucleusApp.AppForms.EHRDldr.Show()
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as OpenEHRDlr for the eBeutaló search window. Here the page argument is not
    ''' passed to an already open window; SetTAJ gets False instead.
    ''' </summary>
    Private Sub OpenEBeutSearch(page As Integer, taj As String)
        If NucleusApp.AppForms.EBEUSrc IsNot Nothing Then
            With DirectCast(NucleusApp.AppForms.EBEUSrc, eBeutSearch)
                NucleusApp.AppForms.EBEUSrc.WindowState = FormWindowState.Normal
                .SetTAJ(taj, False)
                .BringToFront()
            End With
        Else
            Dim eBeutform As New eBeutSearch(EESZT, taj)
            NucleusApp.AppForms.EBEUSrc = eBeutform
            AddHandler eBeutform.SearchForPatient, AddressOf NucleusApp.PatientSearch
            AddHandler DirectCast(eBeutform, telroZo.Common.nedForms.nedForm).FormClosed, AddressOf eBeutForm_Closed
            NucleusApp.AppForms.EBEUSrc.Show()
        End If
    End Sub

    ''' <summary>
    ''' Mirrors OpenEHRDlr: removes the two handlers it added, then disposes the window and clears
    ''' the slot so the next open builds a new one.
    ''' </summary>
    Private Sub eHRFormW_Closed(sender As Object, e As EventArgs)
        With DirectCast(NucleusApp.AppForms.EHRDldr, eHRComm)
            RemoveHandler DirectCast(NucleusApp.AppForms.EHRDldr, telroZo.Common.nedForms.nedForm).FormClosed, AddressOf eHRFormW_Closed
            RemoveHandler .SearchForPatient, AddressOf NucleusApp.PatientSearch
        End With
        NucleusApp.AppForms.EHRDldr.Dispose()
        NucleusApp.AppForms.EHRDldr = Nothing
    End Sub

    ''' <summary>
    ''' Mirrors OpenEBeutSearch in the same way as eHRFormW_Closed.
    ''' </summary>
    Private Sub eBeutForm_Closed(sender As Object, e As EventArgs)
        With DirectCast(NucleusApp.AppForms.EBEUSrc, eBeutSearch)
            RemoveHandler DirectCast(NucleusApp.AppForms.EBEUSrc, telroZo.Common.nedForms.nedForm).FormClosed, AddressOf eBeutForm_Closed
            RemoveHandler .SearchForPatient, AddressOf NucleusApp.PatientSearch
        End With
        NucleusApp.AppForms.EBEUSrc.Dispose()
        NucleusApp.AppForms.EBEUSrc = Nothing
    End Sub

    ''' <summary>
    ''' Each row whose EESZT marker is "+" is queued as a "PO" task under the user's praxis. The
    ''' message only reports whether any row qualified, and ProcessTasks runs either way. Every row
    ''' must be an OltasRec or the loop throws.
    ''' </summary>
    Private Sub EESZTQueueProAddOlt(table As nedTableView)
        Dim sent As Boolean = False
        For Each rec As OltasRec In table.Rows
            If rec.EESZT.Value.ToString = "+" Then
                EESZTService.QueueTask("PO", rec.ID, NucleusApp.LoggedInUser.Praxis)
                sent = True
            End If
        Next

        If sent Then
            NucleusApplication.ShowInfo("eProfil frissítés", "A kijelölt oltás(ok) eProfilba történő beküldése elkezdődött.", table.FindForm)
        Else
            NucleusApplication.ShowInfo("eProfil frissítés", "Nincs kijelölve egy oltás sem!", table.FindForm)
        End If
        ProcessTasks()
    End Sub

    ''' <summary>
    ''' Same as EESZTQueueProAddOlt, but for GyogyszerRec rows queued as "PR" tasks.
    ''' </summary>
    Private Sub EESZTQueueProAddRec(table As nedTableView)
        Dim sent As Boolean = False
        For Each rec As GyogyszerRec In table.Rows
            If rec.EESZT.Value.ToString = "+" Then
                EESZTService.QueueTask("PR", rec.ID, NucleusApp.LoggedInUser.Praxis)
                sent = True
            End If
        Next

        If sent Then
            NucleusApplication.ShowInfo("eProfil frissítés", "A kijelölt receptek eProfilba történő beküldése elkezdődött.", table.FindForm)
        Else
            NucleusApplication.ShowInfo("eProfil frissítés", "Nincs kijelölve egy recept sem!", table.FindForm)
        End If
        ProcessTasks()
    End Sub

    ''' <summary>
    ''' Handles records by marker. On a normal pass, "+" queues a new task and "?" restarts an
    ''' existing one; both count as sent, and "!" only sets anyfailed. On a resend pass, only "!"
    ''' records are handled, as restarted failed tasks, and the result is always False. anyfailed is
    ''' only ever set to True, so one flag collects failures across several calls. Example: markers
    ''' "+", "!", "" on a normal pass give one QueueTask, anyfailed True, and a return of True.
    ''' </summary>
    Private Function ProfileUpdate(records As List(Of RecordView), tipus As String, resendfailed As Boolean, ByRef anyfailed As Boolean) As Boolean
        Dim sent As Boolean = False
        For Each rec As EESZTRec In records
            If Not resendfailed Then
                If rec.EESZT.Value.ToString = "+" Then
                    EESZTService.QueueTask(tipus, rec.ID, NucleusApp.LoggedInUser.Praxis)
                    sent = True
                ElseIf rec.EESZT.Value.ToString = "?" Then
                    EESZTService.ReStartTask(tipus, rec.ID)
                    sent = True
                End If
            End If

            If rec.EESZT.Value.ToString = "!" Then
                If resendfailed Then
                    EESZTService.ReStartFailedTask(tipus, rec.ID)
                Else
                    anyfailed = True
                End If
            End If
        Next
        Return sent
    End Function

    Private Sub EESZTQueueProUpdate(oForm As nedForm)
        Dim anyfailed As Boolean = False
        Dim torzs As Kartonok.Torzskarton = DirectCast(oForm.Content, Kartonok.Torzskarton)
        ' Or rather than OrElse, so all four lists are processed even after one returns True; both
        ' allergy lists use "PA", chronic diseases "PB" and past diseases "PK".
        Dim sent As Boolean = ProfileUpdate(torzs.GyAllergiak.Records, "PA", False, anyfailed) Or ProfileUpdate(torzs.Allergiak.Records, "PA", False, anyfailed) Or ProfileUpdate(torzs.KronBetegsegek.Records, "PB", False, anyfailed) Or ProfileUpdate(torzs.KorBetegsegek.Records, "PK", False, anyfailed)

        If sent Then
            NucleusApplication.ShowInfo("eProfil frissítés", "Az egészségügyi profilváltozások beküldése elkezdődött.", oForm)
        Else
            NucleusApplication.ShowInfo("eProfil frissítés", "Nincs beküldendő profilváltozás!", oForm)
        End If
        ProcessTasks()

        ' The resend offer comes only after the normal queue has been processed, and only if some
        ' record was marked "!". The return values of the resend pass are not used.
        If anyfailed Then
            If NucleusApplication.ShowYesNoQuestion("eProfil frissítés", "Megkísérli a korábbi hibás beküldések újraküldését Is?", Nothing) Then
                ProfileUpdate(torzs.GyAllergiak.Records, "PA", True, anyfailed)
                ProfileUpdate(torzs.Allergiak.Records, "PA", True, anyfailed)
                ProfileUpdate(torzs.KronBetegsegek.Records, "PB", True, anyfailed)
                ProfileUpdate(torzs.KorBetegsegek.Records, "PK", True, anyfailed)

                NucleusApplication.ShowInfo("eProfil frissítés", "A hibás eProfil beküldések újraküldése elkezdődött.", oForm)
                ProcessTasks()
            End If
        End If
    End Sub

    ''' <summary>
    ''' If no "KS" task exists for the id, a "KS" task is queued; if one exists, a closing "KE" task
    ''' is queued instead. Processing runs only when QueueTask returns True.
    ''' </summary>
    Private Sub EESZTQueueKatReSend(id As Long)
        If Not EESZTService.EESZTTask("KS", id, True) Then
            If EESZTService.QueueTask("KS", id, NucleusApp.LoggedInUser.Praxis) Then ProcessTasks()
        Else
            If EESZTService.QueueTask("KE", id, NucleusApp.LoggedInUser.Praxis) Then ProcessTasks()
        End If
    End Sub

    ''' <summary>
    ''' Queues and processes without checking whether a "KS" task already exists.
    ''' </summary>
    Private Sub EESZTQueueKatSend(id As Long)
        EESZTService.QueueTask("KS", id, NucleusApp.LoggedInUser.Praxis)
        ProcessTasks()
    End Sub

    ''' <summary>
    ''' A "KE" task is queued only when a "KS" task already exists; AndAlso skips QueueTask
    ''' otherwise, and then nothing is processed.
    ''' </summary>
    Private Sub EESZTQueueKatEndSend(id As Long)
        If EESZTService.EESZTTask("KS", id, True) AndAlso EESZTService.QueueTask("KE", id, NucleusApp.LoggedInUser.Praxis) Then
            ProcessTasks()
        End If
    End Sub

    ''' <summary>
    ''' A "!" marker restarts the failed "BS" task, and an empty marker queues a new one; any other
    ''' marker queues nothing. In every case the row is then shown as "+" and processing runs.
    ''' </summary>
    Private Sub EESZTQueueBEUReSend(table As nedTableView)
        Dim selbeu As TovkuldesRec = DirectCast(table.SelectedRecord, TovkuldesRec)
        If selbeu IsNot Nothing Then
            If selbeu.EESZT.Value.ToString = "!" Then
                EESZTService.ReStartFailedTask("BS", selbeu.ID)
            ElseIf selbeu.EESZT.Value.ToString = "" Then
                EESZTService.QueueTask("BS", selbeu.ID, NucleusApp.LoggedInUser.Praxis)
            End If
            selbeu.EESZT.Value = "+"
            table.RefreshTableRow(selbeu)
            ProcessTasks()
        End If
    End Sub

    ''' <summary>
    ''' Works like EESZTQueueBEUReSend with "KS" tasks. A row marked "X" also gets a "KE" task and
    ''' keeps its "X"; every other row is set to "+". The steps above never change the marker, so
    ''' this test sees the original value.
    ''' </summary>
    Private Sub EESZTQueueKatReSend(table As nedTableView)
        Dim selrec As MegjelenesRec = DirectCast(table.SelectedRecord, MegjelenesRec)
        If selrec IsNot Nothing Then
            If selrec.EESZT.Value.ToString = "!" Then
                EESZTService.ReStartFailedTask("KS", selrec.ID)
            ElseIf selrec.EESZT.Value.ToString = "" Then
                EESZTService.QueueTask("KS", selrec.ID, NucleusApp.LoggedInUser.Praxis)
            End If
            If selrec.EESZT.Value.ToString = "X" Then
                EESZTService.QueueTask("KE", selrec.ID, NucleusApp.LoggedInUser.Praxis)
            Else
                selrec.EESZT.Value = "+"
            End If
            table.RefreshTableRow(selrec)
            ProcessTasks()
        End If
    End Sub

    ''' <summary>
    ''' Only a selected row marked "X" is deleted. The delete runs at once as an asynchronous "KD"
    ''' task with the table as target, not through the queue.
    ''' </summary>
    Private Sub EESZTStartKatDelete(table As nedTableView)
        Dim selrec As MegjelenesRec = DirectCast(table.SelectedRecord, MegjelenesRec)
        If selrec IsNot Nothing AndAlso selrec.EESZT.Value.ToString = "X" Then
            If IsEESZTOK(False) Then
                EESZT.StartAsyncTask("KD", Nothing, selrec.ID, table, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' If the check fails, the control must be a WebBrowser; it gets a static page saying the
    ''' eProfile cannot be fetched.
    ''' </summary>
    Private Sub EESZTStartGetProfil(id As Long, ctl As Control, breakglass As Boolean)
        If IsEESZTOK(True) Then
            EESZT.StartAsyncTask("PG", Nothing, id, ctl, breakglass)
        Else
            Dim WB As WebBrowser = DirectCast(ctl, WebBrowser)
            Dim NS As String = "<!DOCTYPE html><html><body style= ""background-color: #CCCCCC; font-family: Segoe UI; height: 100%"">" &
                               "<div style=""height: 100%; width: 100%;"">" &
                               "<p style=""height:100%; display:block; text-align:center; vertical-align:middle"">Az eProfil lekérése nem hajtható végre.</p></div></body></html>"

            WB.Document.Write(NS)
            WB.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' After confirmation, starts a "PS" task for the entry's EID, with 0 as the id.
    ''' </summary>
    Private Sub EESZTStartGetProfilAdat(eid As String, ctl As Control)
        If IsEESZTOK(True) Then
            If NucleusApplication.ShowYesNoQuestion("eProfil bejegyzés átvétele", "Biztos, hogy szinkonizálja ezt az eProfil bejegyzést a saját rendszerrel?", Nothing) Then EESZT.StartAsyncTask("PS", eid, 0, ctl, False)
        End If
    End Sub

    ''' <summary>
    ''' Takes over an eProfile entry (the take-over's answer) for the patient of its TAJ, where the card's own entry
    ''' of its kind lands: a chronic or past disease into DIAG, a vaccination into the vaccinations, an allergy into
    ''' the open card's list (saved with the card); the open card shows it.
    ''' </summary>
    Private Sub EESZTProfilAtvetel(it As XElement)
        ' The patient is found from the TAJ attribute. tk stays Nothing when that patient's card
        ' is not open or its content is not a Torzskarton, and the calls below tolerate that.
        Dim root As Long = Person.GetID(it.@TAJ)
        Dim tForm As nedForm = NucleusApp.FormMgr.FindForm(FormManager.FormTypes.Torzskarton, GetTorzsKartonIDbyRoot(root))
        Dim tk As Kartonok.Torzskarton = If(tForm Is Nothing, Nothing, TryCast(tForm.Content, Kartonok.Torzskarton))
        Select Case it.@Kategoria
            Case "Krónikus betegség", "Korábbi betegség"
                Dim tip As String = If(it.@Kategoria = "Krónikus betegség", "K", "A")
                ' A diag of the same kind and code that already exists is not added again, but the
                ' open card is still reloaded.
                If Not Diag.IsExists(root, tip, it.@Kod) Then
                    Dim d As New Diag(tip, it.@Kod) With {.BNONev = it.@Nev, .Felfedezve = Today.ToString("yyyy.MM.dd")}
                    ' Only after a successful save is the new diag recorded as an already sent
                    ' task of its profile type, together with the entry's EID.
                    If d.Save(root, 0L) Then EESZTService.SetTaskSent(If(tip = "K", "PB", "PK"), d.ID, it.@EID)
                End If
                tk?.LoadDiags(Nothing, Nothing)
            Case "Oltás"
                ' No duplicate check here, so taking over the same vaccination twice saves it
                ' twice.
                Call New OltasRec("", it.@Nev, "", Today, "", "").Save(root, 0)
                tk?.LoadOltasok(Nothing)
            Case "Allergia", "Gyógyszerallergia"
                ' An allergy is only taken over into an open card; with no card open, nothing is
                ' stored.
                If tk Is Nothing Then Exit Select
                Dim lst = If(it.@Kategoria = "Allergia", tk.Allergiak, tk.GyAllergiak)
                Dim ar As New AllergRec(If(it.@Kategoria = "Allergia", "A", "G"), it.@Nev, "", "X", "")
                ' The record gets the list table's temporary ID, so it is saved together with the
                ' card's other unsaved records.
                ar.SetTempID(lst.Table.TempID)
                lst.Records.Add(ar)
                lst.Table.RefreshTable()
        End Select
    End Sub

    ''' <summary>
    ''' After confirmation, starts a "PX" task that passes the entry's EID and version.
    ''' </summary>
    Private Sub EESZTStartDelProfilAdat(eid As String, ver As Long, ctl As Control)
        If IsEESZTOK(True) Then
            If NucleusApplication.ShowYesNoQuestion("eProfil bejegyzés törlése", "Biztos, hogy törli ezt az eProfil bejegyzést az EESZT-ből (a saját rendszert a törlés nem érinti)?", Nothing) Then
                EESZT.StartAsyncTask("PX", eid, ver, ctl, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Silent checks: if EESZT is not ready, the background checks are skipped without asking the
    ''' user. The filter travels as the task's string argument.
    ''' </summary>
    Private Sub EESZTStarteKATCheck(tl As Control, root As Long, filter As String)
        If IsEESZTOKSilent(True) Then EESZT.StartAsyncTask("KC", filter, root, tl, False)
    End Sub

    Private Sub EESZTStarteHRCheck(tl As Control, root As Long, from As Date)
        If IsEESZTOKSilent(True) Then EESZT.StartAsyncTask("EC", Nothing, root, tl, False)
    End Sub

    ''' <summary>
    ''' Starts an "RC" check for the patient's root id with the table as target, again only after a
    ''' silent check.
    ''' </summary>
    Private Sub EESZTStartCheckGyKiv(table As nedTableView, root As Long)
        If IsEESZTOKSilent(True) Then
            EESZT.StartAsyncTask("RC", Nothing, root, table, False)
        End If
    End Sub

    ''' <summary>
    ''' refVal must parse as a Long; otherwise nothing is queued or processed. If QueueTask returns
    ''' False, the failed "SZ" task is restarted with the same ids.
    ''' </summary>
    Private Sub EESZTQueueSZRSend(id As Long, refVal As String)
        Dim SZRID As Long
        If Long.TryParse(refVal, SZRID) Then
            If Not EESZTService.QueueTask("SZ", id, SZRID, NucleusApp.LoggedInUser.Praxis) Then EESZTService.ReStartFailedTask("SZ", id, SZRID)
            ProcessTasks()
        End If
    End Sub

    ''' <summary>
    ''' If QueueTask returns False, the stored image of the existing "XS" task is deleted and the
    ''' task restarted with the new image id.
    ''' </summary>
    Private Sub EESZTQueueStructDocSend(name As String, id As Long, imgid As Long)
        If Not EESZTService.QueueTask("XS", id, imgid, NucleusApp.LoggedInUser.Praxis) Then
            EESZTService.DeleteImage("XS", id)
            EESZTService.ReStartTask("XS", id, imgid)
        End If
        ProcessTasks()
    End Sub

    ''' <summary>
    ''' Same as EESZTQueueStructDocSend, but for "ES" tasks.
    ''' </summary>
    Private Sub EESZTQueueDocSend(id As Long, imgid As Long)
        If Not EESZTService.QueueTask("ES", id, imgid, NucleusApp.LoggedInUser.Praxis) Then
            EESZTService.DeleteImage("ES", id)
            EESZTService.ReStartTask("ES", id, imgid)
        End If
        ProcessTasks()
    End Sub

    ''' <summary>
    ''' With interact False, the task is queued without the interactive EESZT check. Unlike the
    ''' document sends, a rejected queue here restarts the task through ReStartFailedTask.
    ''' </summary>
    Private Sub EESZTQueueBeutSend(id As Long, imgid As Long, interact As Boolean)
        If Not interact OrElse IsEESZTOK(True) Then
            If Not EESZTService.QueueTask("BS", id, imgid, NucleusApp.LoggedInUser.Praxis) Then
                EESZTService.DeleteImage("BS", id)
                EESZTService.ReStartFailedTask("BS", id, imgid)
            End If
            ProcessTasks()
        End If
    End Sub

    Private Sub EESZTDeleteTask(tasktype As String, id As Long)
        EESZTService.DeleteTask(tasktype, id)
    End Sub

    ''' <summary>
    ''' Passes False as the third argument, unlike the "KS" checks above, which pass True.
    ''' </summary>
    Private Function EESZTTaskExits(tasktype As String, id As Long) As Boolean
        Return EESZTService.EESZTTask(tasktype, id, False)
    End Function

    ''' <summary>
    ''' The queue is processed only when IsEESZTOK succeeds; otherwise this call does nothing.
    ''' </summary>
    Private Sub ProcessTasks()
        If IsEESZTOK() Then
            EESZT.ProcessTasks()
        End If
    End Sub

    ''' <summary>
    ''' The list item's Tag holds the recept ID; CLng converts it before the recept opens.
    ''' </summary>
    Private Sub ReceptClick(sender As Object, e As EventArgs)
        Dim rcItm As ListViewItem = DirectCast(sender, ListViewItem)
        OpenRecept(Nothing, CLng(rcItm.Tag), "", False)
    End Sub
#End Region

#Region "EESZT levelkezeles"
    ''' <summary>
    ''' Starts an "RK" task for the recept ID in the item's Tag, with the list item itself as
    ''' target.
    ''' </summary>
    Private Sub EEESZTKeziKiad(sender As Object, e As EventArgs)
        Dim rcItm As ListViewItem = DirectCast(sender, ListViewItem)
        If IsEESZTOK(True) Then EESZT.StartAsyncTask("RK", Nothing, CLng(rcItm.Tag), rcItm, False)
    End Sub

    ''' <summary>
    ''' Does nothing when eid is Nothing. The toast goes to the caller's parent, and the record id
    ''' is passed as the task's target.
    ''' </summary>
    Private Sub GeteBeut(caller As Control, id As Long, eid As String)
        If eid IsNot Nothing AndAlso IsEESZTOK(True) Then
            If caller IsNot Nothing Then NucleusApplication.ShowToast(caller.Parent, "eBeutaló ellenőrzése elindítva...", Nothing)
            EESZT.StartAsyncTask("BG", eid, 0, id, False)
        End If
    End Sub

    ''' <summary>
    ''' Unlike GeteBeut, this does not check eid for Nothing before starting the "EG" task with its
    ''' version.
    ''' </summary>
    Private Sub GeteHrDoc(caller As Control, id As Long, eid As String, ver As Long)
        If IsEESZTOK(True) Then
            If caller IsNot Nothing Then NucleusApplication.ShowToast(caller.Parent, "eHR dokumentum lekérése elindítva...", Nothing)
            EESZT.StartAsyncTask("EG", eid, ver, id, False)
        End If
    End Sub

    ''' <summary>
    ''' The Tag must hold a boxed Long, because DirectCast does not convert. Once the revoke starts,
    ''' the Tag is negated so a second click on the same item fails the id &gt; 0 test. Example: Tag
    ''' 42 becomes -42.
    ''' </summary>
    Private Sub EEESZTRevokeERecept(sender As Object, e As EventArgs)
        Dim rcItm As ListViewItem = DirectCast(sender, ListViewItem)
        Dim id As Long = DirectCast(rcItm.Tag, Long)

        If IsEESZTOK(True) AndAlso id > 0 Then
            EESZT.StartAsyncTask("RR", Nothing, id, rcItm, False)
            rcItm.Tag = -1 * id
        End If
    End Sub

#End Region

End Class
