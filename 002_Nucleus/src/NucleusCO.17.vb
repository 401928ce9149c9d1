' Builds the main menu bar with its extra command buttons and wires their click handlers when the
' object is constructed. It also provides helpers that queue or start EESZT tasks, and a progress
' handler that updates open forms when those tasks report back. Queue helpers register a task code
' and a record ID with EESZTService and then call ProcessTasks, which runs the queue only when
' IsEESZTOK passes. Interactive actions start async tasks on EESZT directly and pass the calling
' control along with them. EESZTProgressHandler branches on each event's task code, finds the
' affected open form through FormMgr, and refreshes its rows or status colours.
Imports DevComponents.DotNetBar
Imports telroZo.Nucleus
Imports telroZo.Nucleus.EESZT
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.Common.DataModel.Kartonok
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports nedRecept = telroZo.Nucleus.nedRecept

Partial Public Class NucleusCO
	Dim EESZTForcedUse As Boolean = False
	''' <summary>
	''' Cached reference to the shared application object, used for GUI scaling, form lookup and
	''' database queries throughout this class.
	''' </summary>
	Private ReadOnly NucleusApp As NucleusApplication = NucleusApplication.NucleusApp
	Private Testing As Boolean = False
	''' <summary>
	''' Each ButtonItem takes an internal name and a visible caption. Only the items passed to
	''' AddCommItems in the constructor, plus the TAJELL sub-items, are placed on the menu here.
	''' </summary>
	Private ReadOnly NEWNNPL As New ButtonItem("NEWNN", "Új nővérnapló bejegyzés")
	Private ReadOnly DCTRSEL As New ButtonItem("DOCSL", "Rendelésben közreműködő orvos kiválasztása")
	Private ReadOnly TAJELL As New ButtonItem("TAJELL", "TAJ ellenőrzés")
	Private ReadOnly TAJELL_PWD As New ButtonItem("TAJELL_PWD", "TAJ ellenőrzés jelszavának beállítása")
	Private ReadOnly TAJELL_OFF As New ButtonItem("TAJELL_OFF", "TAJ ellenőrzés ideiglenesen leállítva")
	Private ReadOnly TAJELL_STATUS As New ButtonItem("TAJELL_STATUS", "TAJ ellenőrzés státusza")
	Private ReadOnly NUCNET As New ButtonItem("NUCNET", "Nucleus <NET> szerver státusz")
	Private ReadOnly DATAIMP As New ButtonItem("TORZSA", "Törzsadat átvétel")
	Private ReadOnly EXCIMP As New ButtonItem("EXCIMP", "Excel import")
	Private ReadOnly DOKIMP As New ButtonItem("DOKIMP", "Dokumentumok beolvasása")
	Private ReadOnly CHGREND As New ButtonItem("CHGREND", "Váltás a rendelések között")
	Private ReadOnly EHRDLR As New ButtonItem("EHRDLR", "EESZT eKatalógus és eHR Dokumentum keresés")
	Private ReadOnly ERCSND As New ButtonItem("ERCSND", "Csoportos eRecept beküldés")
	Private ReadOnly EMEDW As New ButtonItem("EMEDW", "eMedworks rendszerillesztés")
	''' <summary>
	''' The menu bar caption is fixed, and the version string comes from the running assembly.
	''' </summary>
	Friend ReadOnly MainMenu As New NucleusMenubar("Nucleus MD (CO)", My.Application.Info.Version.ToString())
	Friend ReadOnly OpenFileDialog As New OpenFileDialog()
	Friend ReadOnly FolderBrowserDialog As New FolderBrowserDialog()
	Friend ActiveMunkaltatoID As Long = 0
	Friend ActiveMunkaltatoName As String = ""
	Friend commonBinVersion As String = ""
	Friend OrvosAdatok As New Orvos("", "")
	Friend UserList As New ArrayList()
	Friend ReceptFormat As Integer = 2009
	Friend Asszisztens As String = ""

	''' <summary>
	''' Sets the DPI scale before any form is shown, then shows the splash screen, hooks the menu
	''' bar events, configures the extra buttons and adds them to the bar.
	''' </summary>
	Public Sub New()
		' 96 DPI is the Windows baseline, so a 144 DPI screen gives a scale of 144 / 96 = 1.5, and
		' a 96 DPI screen gives exactly 1.
		Using g As Graphics = My.Forms.SplashScreen.CreateGraphics()
			NucleusApp.GUI.DPIScale = If(g.DpiX <> 96.0F, g.DpiX / 96.0F, 1.0F)
		End Using

		My.Forms.SplashScreen.Show()
		' Update forces the splash screen to paint now, because the rest of construction runs on
		' the same thread before the message loop starts.
		My.Forms.SplashScreen.Update()

		AddHandler MainMenu.FormLoaded, AddressOf MainMenu_FormLoaded
		AddHandler MainMenu.AppClose, AddressOf MainMenu_AppClose
		AddHandler MainMenu.AboutClicked, AddressOf MainMenu_AboutClicked
		AddHandler MainMenu.SetupBtnClicked, AddressOf MainMenu_SetupBtnClicked
		AddHandler MainMenu.OnLineHelpClicked, AddressOf MainMenu_OnLineHelpClicked
		AddHandler MainMenu.VerzioinfoClicked, AddressOf MainMenu_VerzioinfoClicked
		AddHandler MainMenu.AnyButtonClicked, AddressOf MainMenu_BtnClicked

		' BeginGroup draws a separator before each of these items, splitting the added buttons
		' into groups.
		CHGREND.BeginGroup = True
		NUCNET.BeginGroup = True
		DATAIMP.BeginGroup = True
		EMEDW.BeginGroup = True

		' The NUCNET and EMEDW buttons start disabled, even though NUCNET already has a click
		' handler attached below.
		NUCNET.Enabled = False
		DATAIMP.Enabled = True
		EXCIMP.Enabled = True
		DOKIMP.Enabled = True
		EMEDW.Enabled = False

		' The TAJ check button becomes a submenu holding the password, temporary-off and status
		' items.
		TAJELL.SubItems.AddRange(New BaseItem() {TAJELL_PWD, TAJELL_OFF, TAJELL_STATUS})

		AddHandler TAJELL_PWD.Click, AddressOf TAJELL_PWD_Click
		AddHandler TAJELL_OFF.Click, AddressOf TAJELL_OFF_Click
		AddHandler TAJELL_STATUS.Click, AddressOf TAJCheckStatus_Click
		AddHandler CHGREND.Click, AddressOf CHGREND_Click
		AddHandler NUCNET.Click, AddressOf NucleusNET_Click
		AddHandler DATAIMP.Click, AddressOf DATAIMP_Click
		AddHandler DOKIMP.Click, AddressOf DOKIMP_Click
		AddHandler EXCIMP.Click, AddressOf EXCIMP_Click

		' The order of this array is the order in which the buttons appear on the menu bar.
		MainMenu.AddCommItems(New BaseItem() {TAJELL, CHGREND, NUCNET, DATAIMP, EXCIMP, DOKIMP, EMEDW})

		OpenFileDialog.FileName = "*.exp"
	End Sub

	''' <summary>
	''' Queues profile changes from the four profile tables of an open Torzskarton form, then offers
	''' to resend earlier failed submissions.
	''' </summary>
	Private Sub EESZTQueueProUpdate(oForm As nedForm)
		Dim incomplete As Boolean = False

		With DirectCast(oForm.Content, Torzskarton)
			' Or rather than OrElse makes all four ProfileUpdate calls run, so every table is
			' queued even after an earlier call returns True.
			If _
				ProfileUpdate(.GyAllergiak.Records, "PA", False, incomplete) Or
				ProfileUpdate(.Allergiak.Records, "PA", False, incomplete) Or
				ProfileUpdate(.KronBetegsegek.Records, "PB", False, incomplete) Or
				ProfileUpdate(.KorBetegsegek.Records, "PK", False, incomplete) Then

				NucleusApplication.ShowInfo("eProfil frissítés", "Az egészségügyi profilváltozások beküldése elkezdődött.", oForm)
			Else
				NucleusApplication.ShowInfo("eProfil frissítés", "Nincs beküldendő profilváltozás!", oForm)
			End If

			ProcessTasks()

			' The retry question appears only if incomplete was set during the first pass. The
			' retry pass repeats the same calls with True as the third argument.
			If incomplete AndAlso NucleusApplication.ShowYesNoQuestion("eProfil frissítés",
				"Megkísérli a korábbi hibás beküldések újraküldését is?", Nothing) Then

				ProfileUpdate(.GyAllergiak.Records, "PA", True, incomplete)
				ProfileUpdate(.Allergiak.Records, "PA", True, incomplete)
				ProfileUpdate(.KronBetegsegek.Records, "PB", True, incomplete)
				ProfileUpdate(.KorBetegsegek.Records, "PK", True, incomplete)

				NucleusApplication.ShowInfo("eProfil frissítés", "A hibás eProfil beküldések újraküldése elkezdődött.", oForm)

				ProcessTasks()
			End If
		End With
	End Sub

	''' <summary>
	''' Queues a KS task for the given record and tries to process the queue right away.
	''' </summary>
	Private Sub EESZTQueueKatSend(id As Long)
		EESZTService.QueueTask("KS", id, 0)
		ProcessTasks()
	End Sub

	''' <summary>
	''' Queues the KE task only when a KS task already exists for this id (EESZTTask called with
	''' True), and processes the queue only if queuing succeeded.
	''' </summary>
	Private Sub EESZTQueueKatEndSend(id As Long)
		If EESZTService.EESZTTask("KS", id, True) Then
			If EESZTService.QueueTask("KE", id, 0) Then ProcessTasks()
		End If
	End Sub

	''' <summary>
	''' The EESZT cell marker decides the action: "!" restarts the failed BS task and "" queues a
	''' new one. The row is marked "+" in every case, including other marker values that queue
	''' nothing.
	''' </summary>
	Private Sub EESZTQueueBEUReSend(table As nedTableView)
		Dim rec As TovkuldesRec = DirectCast(table.SelectedRecord, TovkuldesRec)

		If Not rec Is Nothing Then
			If rec.EESZT.Value.ToString = "!" Then
				EESZTService.ReStartFailedTask("BS", rec.ID)
			ElseIf rec.EESZT.Value.ToString = "" Then
				EESZTService.QueueTask("BS", rec.ID, 0)
			End If
			rec.EESZT.Value = "+"
			table.RefreshTableRow(rec)

			ProcessTasks()
		End If
	End Sub

	''' <summary>
	''' Same marker logic as the BS resend, except that a row already marked "X" gets a KE task
	''' instead and keeps its "X".
	''' </summary>
	Private Sub EESZTQueueKatReSend(table As nedTableView)
		Dim rec As MegjelenesRec = DirectCast(table.SelectedRecord, MegjelenesRec)

		If Not rec Is Nothing Then
			If rec.EESZT.Value.ToString = "!" Then
				EESZTService.ReStartFailedTask("KS", rec.ID)
			ElseIf rec.EESZT.Value.ToString = "" Then
				EESZTService.QueueTask("KS", rec.ID, 0)
			End If
			If rec.EESZT.Value.ToString = "X" Then
				EESZTService.QueueTask("KE", rec.ID, 0)
			Else
				rec.EESZT.Value = "+"
			End If
			table.RefreshTableRow(rec)

			ProcessTasks()
		End If
	End Sub

	''' <summary>
	''' Deletion starts only for rows marked "X", and only after the interactive IsEESZTOK check
	''' passes.
	''' </summary>
	Private Sub EESZTStartKatDelete(table As nedTableView)
		Dim mrec As MegjelenesRec = DirectCast(table.SelectedRecord, MegjelenesRec)

		If Not mrec Is Nothing Then
			If mrec.EESZT.Value.ToString = "X" Then
				If IsEESZTOK(False) Then EESZT.StartAsyncTask("KD", Nothing, mrec.ID, table, False)
			End If
		End If
	End Sub

	''' <summary>
	''' When EESZT is not available, ctl is treated as a WebBrowser and shows a grey placeholder
	''' page. Any other control type would make the DirectCast throw.
	''' </summary>
	Private Sub EESZTStartGetProfil(id As Long, ctl As Control, breakglass As Boolean)
		If IsEESZTOK(True) Then
			EESZT.StartAsyncTask("PG", Nothing, id, ctl, breakglass)
		Else
			With DirectCast(ctl, WebBrowser)
				.Document.Write("<!DOCTYPE html><html><body style=""background-color: #CCCCCC; font-family: Segoe UI; height: 100%"">" &
								"<div style=""height: 100%; width: 100%;"">" &
								"<p style=""height:100%; display:block; text-align:center; vertical-align:middle"">Az eProfil lekérése nem hajtható végre.</p></div></body></html>")
				.Refresh()
			End With
		End If
	End Sub

	''' <summary>
	''' Both the EESZT check and the user's confirmation must pass before the PS task starts.
	''' AndAlso skips the question when the check fails.
	''' </summary>
	Private Sub EESZTStartGetProfilAdat(eid As String, ctl As Control)
		If Not (IsEESZTOK(True) AndAlso NucleusApplication.ShowYesNoQuestion("eProfil bejegyzés átvétele", "Biztos, hogy szinkonizálja ezt az eProfil bejegyzést a saját rendszerrel?", Nothing)) Then Exit Sub

		EESZT.StartAsyncTask("PS", eid, 0, ctl, False)
	End Sub

	''' <summary>
	''' Same guard as the sync action. The ver argument is passed as the task's numeric parameter.
	''' </summary>
	Private Sub EESZTStartDelProfilAdat(eid As String, ver As Long, ctl As Control)
		If Not (IsEESZTOK(True) AndAlso NucleusApplication.ShowYesNoQuestion("eProfil bejegyzés törlése", "Biztos, hogy törli ezt az eProfil bejegyzést az EESZT-ből (a saját rendszert a törlés nem érinti)?", Nothing)) Then Exit Sub

		EESZT.StartAsyncTask("PX", eid, ver, ctl, False)
	End Sub

	''' <summary>
	''' Uses the silent availability check, so a background check shows nothing when EESZT is not
	''' usable.
	''' </summary>
	Private Sub EESZTStarteHRCheck(tl As Control, root As Long, from As Date)
		If Not IsEESZTOKSilent(True) Then Exit Sub

		EESZT.StartAsyncTask("EC", Nothing, root, tl, False)
	End Sub

	Private Sub EESZTStartCheckGyKiv(table As nedTableView, root As Long)
		If Not IsEESZTOKSilent(True) Then Exit Sub

		EESZT.StartAsyncTask("RC", Nothing, root, table, False)
	End Sub

	''' <summary>
	''' If QueueTask returns False for a document, the existing entry is reused: its stored image is
	''' deleted and the task is restarted with the new image id.
	''' </summary>
	Private Sub EESZTQueueDocSend(doctype As String, id As Long, imgid As Long)
		If Not EESZTService.QueueTask(doctype, id, imgid, 0) Then
			EESZTService.DeleteImage(doctype, id)
			EESZTService.ReStartTask(doctype, id, imgid)
		End If

		ProcessTasks()
	End Sub

	''' <summary>
	''' When interact is False, the interactive EESZT check and its dialogs are skipped and the task
	''' is queued straight away.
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

	''' <summary>
	''' Calls EESZTTask with False, whereas EESZTQueueKatEndSend calls it with True for the same
	''' kind of lookup.
	''' </summary>
	Private Function EESZTTaskExits(tasktype As String, id As Long) As Boolean
		EESZTTaskExits = EESZTService.EESZTTask(tasktype, id, False)
	End Function

	Private Sub ProcessTasks()
		If IsEESZTOK() Then EESZT.ProcessTasks()
	End Sub

	''' <summary>
	''' The clicked list item's Tag carries the prescription id handed to OpenRecept.
	''' </summary>
	Private Sub ReceptClick(sender As Object, e As EventArgs)
		Dim sm As ListViewItem = DirectCast(sender, ListViewItem)

		OpenRecept(Nothing, sm.Tag, "", False)
	End Sub

	''' <summary>
	''' Negating Tag after the start marks the item as in progress, so a second click fails the Tag
	''' &gt; 0 test. For example, Tag 57 becomes -57.
	''' </summary>
	Private Sub EEESZTRevokeERecept(sender As Object, e As EventArgs)
		Dim sm As ListViewItem = DirectCast(sender, ListViewItem)

		If IsEESZTOK(True) AndAlso sm.Tag > 0 Then
			EESZT.StartAsyncTask("RR", Nothing, sm.Tag, sm, False)
			sm.Tag = -1 * sm.Tag
		End If
	End Sub

	''' <summary>
	''' The toast appears on the caller's parent, and only when a caller is given. The id is passed
	''' as the task's target argument.
	''' </summary>
	Private Sub GeteHrDoc(caller As Control, id As Long, eid As String, ver As Long)
		If IsEESZTOK(True) Then
			If Not caller Is Nothing Then NucleusApplication.ShowToast(caller.Parent, "eHR dokumentum lekérése elindítva...", Nothing)

			EESZT.StartAsyncTask("EG", eid, ver, id, False)
		End If
	End Sub

	''' <summary>
	''' Called as EESZT tasks report progress. Each branch locates the open form tied to e.RefId, if
	''' there is one, and updates it. A form that is not open is simply skipped.
	''' </summary>
	Private Sub EESZTProgressHandler(ByVal sender As Object, ByVal e As EESZTTaskEventArgs)
		Select Case e.TaskType
			Case "R"
				' Task "R" hides the login form if it exists and drops the EESZT reference.
				If Not NucleusApp.AppForms.EESZTLogin Is Nothing Then NucleusApp.AppForms.EESZTLogin.Visible = False
				EESZT = Nothing
			Case "DS", "DR", "DC"
				' The eDocument window waits disabled for its request: it shows the new state and is enabled again.
				CType(NucleusApp.AppForms.EDocuments, TreeNaplo)?.ReloadData()
			Case "ES", "MS", "ZS"
				' Maps the task code to the document kind used in the form lookup: MS gives
				' MutLeir, ZS gives Zaro, and ES gives AmbLap. A negative Result is passed on as
				' the failure flag.
				Dim dt As Object = IIf(e.TaskType = "MS", "MutLeir", IIf(e.TaskType = "ZS", "Zaro", "AmbLap"))
				Dim rt As RTFDocument = DirectCast(NucleusApp.FormMgr.FindForm(FormManager.FormTypes.Dokumentum, e.RefId.ToString(), dt), RTFDocument)

				If Not rt Is Nothing Then
					rt.SetEESZTRes(e.Result < 0)
				End If
			Case "BS"
				' Looks up the parent card of the sent document. If(…, 0) turns a missing row into
				' 0, so FindForm receives a number.
				Dim om As nedForm = DirectCast(NucleusApp.FormMgr.FindForm(FormManager.FormTypes.Karton, If(NucleusApp.DBConn.RunScalarQry($"SELECT Parent FROM Dokumentumok WHERE ID={e.RefId}"), 0)), nedForm)
				If Not om Is Nothing Then DirectCast(om.Content, VizsgalatiLap).LoadTovkuldLista(Nothing)

				Dim rt As RTFDocument = DirectCast(NucleusApp.FormMgr.FindForm(FormManager.FormTypes.Dokumentum, e.RefId.ToString()), RTFDocument)

				If Not rt Is Nothing Then
					rt.SetEESZTRes(e.Result < 0)
				End If
			Case "KS"
				Dim om As nedForm = DirectCast(NucleusApp.FormMgr.FindForm(FormManager.FormTypes.Karton, e.RefId), nedForm)

				If Not om Is Nothing Then
					Dim panel As nedFormPanel = om.FindPanel("BETEGFORGNAPLO")
					' Cards show their visit list in either of two panels, so the second name is
					' tried when the first panel is absent.
					If panel Is Nothing Then panel = om.FindPanel("ELLATASNAPLO")
					VizsgalatiLap.SetEESZTStatus(panel, e.Result)
				End If

				' A successful KS with no open card form queues the closing KE task automatically.
				If e.Result = 1 AndAlso om Is Nothing Then
					EESZTService.QueueTask("KE", e.RefId, 0)
					ProcessTasks()
				End If

				' Finds the root card of the same patient and reloads its visit list, keeping the
				' table's current button state.
				om = DirectCast(NucleusApp.FormMgr.FindForm(FormManager.FormTypes.Karton, NucleusApp.DBConn.RunScalarQry("SELECT RecordID FROM Kartonok WHERE Root in (SELECT Root FROM Kartonok WHERE RecordID=" & e.RefId & ") And (Type Like 'Törzskarton%' OR Type = 'AmbulansBetegKarton')")), nedForm)
				If Not om Is Nothing AndAlso TypeOf om.Content Is Torzskarton Then
					With DirectCast(om.Content, Torzskarton)
						.LoadMegjelenesek(Nothing, .Megjelenesek.Table.BtnState)
					End With
				End If
			' Profile tasks are mapped to the card record that shows them, the panel name and the
			' table control name, and then the matching row is recoloured.
			Case "PA", "PO", "PB", "PK", "PR"
				Dim frm As Long
				Dim ctl As String = ""
				Dim fl As String = ""
				Dim om As nedForm

				Select Case e.TaskType
					Case "PA"
						frm = If(NucleusApp.DBConn.RunScalarQry("SELECT TOP(1) K.RecordID FROM XMLSD X INNER JOIN Kartonok K ON K.ROOT=X.PID AND (K.Type Like 'Törzs%' OR K.TYPE='AmbulansBetegKarton') AND X.XID=" & e.RefId.ToString), 0)
						ctl = "ALLERGIAK"
						' Flag 1 selects the drug allergy table; any other value selects the
						' general allergy table.
						If e.Flag = 1 Then
							fl = "_GYOGYSZ_ALLERGIAK"
						Else
							fl = "_ALT_ALLERGIAK"
						End If
					Case "PO"
						frm = If(NucleusApp.DBConn.RunScalarQry("SELECT REF FROM XMLSD WHERE XID=" & e.RefId.ToString), 0)
						ctl = "OLTASOK"
						fl = "OLTASOK"
					Case "PB", "PK"
						frm = If(NucleusApp.DBConn.RunScalarQry("SELECT TOP(1) K.RecordID FROM DIAG D INNER JOIN Kartonok K ON K.ROOT=D.PID AND (K.Type Like 'Törzs%' OR K.TYPE='AmbulansBetegKarton') AND D.DID=" & e.RefId.ToString), 0)
						If e.TaskType = "PB" Then
							ctl = "KRON_BETEGSEGEK"
							fl = "_KRONBET"
						Else
							ctl = "KOR_BETEGSEGEK"
							fl = "_KORBET"
						End If
					Case "PR"
						frm = If(NucleusApp.DBConn.RunScalarQry("SELECT TOP(1) K.RecordID FROM Receptek R INNER JOIN Kartonok K ON K.ROOT=R.Root AND (K.Type Like 'Törzs%' OR K.TYPE='AmbulansBetegKarton') AND R.RecordID=" & e.RefId.ToString), 0)
						ctl = "ALL.GYOGYSZEREK"
						fl = "_ALL_GYOGYSZEREK"
				End Select

				om = DirectCast(NucleusApp.FormMgr.FindForm(FormManager.FormTypes.Karton, frm), nedForm)
				If Not om Is Nothing Then
					' Only the row whose ID equals RefId changes. A Result of -1 gives red with
					' "!" and 1 gives green with "X"; other results only set the white text
					' colour.
					With DirectCast(om.FindPanel(ctl).GetControl(fl, False), nedTableView)
						For Each ch As EESZTRec In .Rows
							If ch.ID = e.RefId Then
								If e.Result = -1 Then
									ch.EESZT.BackColor = Color.Red
									ch.EESZT.Value = "!"
								ElseIf e.Result = 1 Then
									ch.EESZT.BackColor = Color.Green
									ch.EESZT.Value = "X"
								End If
								ch.EESZT.ForeColor = Color.White

								.RefreshTableRow(ch)
								Exit For
							End If
						Next
					End With
				End If
			Case "RS"
				Dim om As nedForm
				Dim rid, rt2 As Long

				' The row is read as Root, RecordID, Parent and Nap. Parent is used as the card
				' id, and RecordID is the key used to find the drug row.
				Dim res() As Object = NucleusApp.DBConn.RunSqlToRow($"SELECT Root,RecordID,Parent,Nap FROM Receptek WHERE ID={e.RefId}")
				If Not res Is Nothing Then
					Dim rt As Long = res(0)
					rt2 = res(1)
					rid = res(2)
					om = DirectCast(NucleusApp.FormMgr.FindForm(FormManager.FormTypes.Karton, rid), nedForm)
					If Not om Is Nothing Then
						Dim vl As VizsgalatiLap = om.Content
						Dim ctl As nedTableView = vl.AllGyogyszerek.Table
						Dim rec As GyogyszerRec = ctl?.FindRecord(rt2)
						' The drug row is looked for first in the all-drugs table and then in the
						' acute-drugs table.
						If rec Is Nothing Then
							ctl = vl.AkutGyogyszerek.Table
							rec = ctl?.FindRecord(rt2)
						End If

						If Not rec Is Nothing Then
							nedRecept.Gyogyszereles.SetFelirValue(rec, rid)
							If e.Result < 0 Then
								rec.EESZT.BackColor = Color.Red
							ElseIf e.Result = 1 Then
								rec.EESZT.BackColor = Color.Green
							End If
							rec.EESZT.ForeColor = Color.White
							ctl.RefreshTableRow(rec)
						End If
					End If

					' ERCPS is updated whenever the prescription row exists, whether or not its
					' card form is open.
					If Not ERCPS Is Nothing Then ERCPS.SetStatus(e.RefId, e.Result)
				End If
		End Select
	End Sub
End Class
