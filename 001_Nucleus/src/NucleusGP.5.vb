' Part of the main window class: it reacts to progress events of EESZT background tasks and builds
' the main menu. Each task event goes first to the application-wide handler and is handled here
' only if that handler returns False. Here a task type code picks the work: clearing the service
' reference, queueing a follow-up task, reloading a window, or colouring the matching row in an
' open patient window's table. The constructor reads the screen scale from the splash screen, then
' wires the menubar events and the button items declared below. It also sets up submenus and hands
' the items to the menubar's groups.
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Common.nedStd
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.Common
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.Common.Interfaces

Imports telroZo.Nucleus.EESZT
Imports telroZo.Nucleus.nedRecept
Imports DevComponents.DotNetBar
Imports telroZo.Common
Imports telroZo.Common.Models
Imports telroZo.Nucleus.Common.Enums
Imports telroZo.Nucleus.Common.DataModel.Kartonok


Partial Public Class NucleusGP
	''' <summary>
	''' Every branch ends quietly when the form or row it needs is not open, so an event for a
	''' closed window changes nothing on screen.
	''' </summary>
	Private Sub EESZTProgressHandler(sender As Object, e As EESZTTaskEventArgs)
		' A True result means the application-wide handler consumed the event, so none of the
		' cases below run.
		If NucleusApp.EESZTProgressHandler(sender, e.TaskType, e.Result, e.RefId) Then Exit Sub

		Select Case e.TaskType
			Case "R"
				EESZT = Nothing
			' The follow-up "KE" task is queued under the same RefId for the logged-in user's
			' practice before ProcessTasks runs, so the queue already holds it when processing
			' starts.
			Case "KS" : EESZTService.QueueTask("KE", e.RefId, NucleusApp.LoggedInUser.Praxis) : ProcessTasks()
			Case "BS"
				' RefId is turned into text and then into a Long to find the open RTF document
				' window with that id; without one, nothing is updated.
				Dim recsend As RTFDocument = NucleusApp.FormMgr.FindForm(FormManager.FormTypes.RTFDoc, CLng(e.RefId.ToString))
				If recsend IsNot Nothing Then EPUv2IdoSearch.UpdtBeuID(EESZT, recsend.RefObject, recsend.EID)
			Case "DS", "DR", "DC"
				' The eDocument window waits disabled for its request: it shows the new state and is enabled again.
				CType(NucleusApp.AppForms.EDocuments, TreeNaplo)?.ReloadData()
			Case "PS"
				' An eProfile entry taken over lands where the card's own entry of its kind lands.
				If e.Result = 1 Then EESZTProfilAtvetel(e.Answer.Element("Item"))
			' Each of these types works out three things: RID, the patient card whose window is
			' searched; FN, the panel name; and FP, the table control inside that panel.
			Case "PO", "PB", "PA", "PK", "PR"
				Dim FN As String = "", FP As String = ""
				Dim frm As nedForm
				Dim RID As Long
				Select Case e.TaskType
					Case "PA"
						' Finds the first base card (type starting with 'Törzs' or
						' 'AmbulansBetegKarton') of the patient who owns the XMLSD row. Flag 1
						' selects the drug allergy table, and any other flag selects the
						' other-allergies table.
						RID = NucleusApp.DBConn.RunScalarQry("SELECT TOP(1) K.RecordID FROM XMLSD X INNER JOIN Kartonok K ON K.ROOT=X.PID AND (K.Type Like 'Törzs%' OR K.TYPE='AmbulansBetegKarton') AND X.XID=" & CStr(e.RefId))
						FN = "ALLERGIAK"
						If e.Flag = 1 Then
							FP = "_GYOGYSZ_ALLERGIAK"
						Else
							FP = "_ALT_ALLERGIAK"
						End If
					' Vaccinations take the card id straight from the REF column of the XMLSD row,
					' with no join to Kartonok.
					Case "PO" : RID = NucleusApp.DBConn.RunScalarQry("SELECT REF FROM XMLSD WHERE XID=" & CStr(e.RefId)) : FN = "OLTASOK" : FP = "OLTASOK"
                    ' Uses the same base-card lookup as "PA", but through the DIAG row. "PB"
                    ' targets the chronic disease table and "PK" the other disease table.
                    Case "PB", "PK" : RID = NucleusApp.DBConn.RunScalarQry("SELECT TOP(1) K.RecordID FROM DIAG D INNER JOIN Kartonok K ON K.ROOT=D.PID AND (K.Type Like 'Törzs%' OR K.TYPE='AmbulansBetegKarton') AND D.DID=" & CStr(e.RefId))
                        If e.TaskType = "PB" Then FN = "KRON_BETEGSEGEK" : FP = "_KRONBET" Else FN = "KOR_BETEGSEGEK" : FP = "_KORBET"
                    Case "PR" : RID = NucleusApp.DBConn.RunScalarQry("SELECT TOP(1) K.RecordID FROM Receptek R INNER JOIN Kartonok K ON K.ROOT=R.Root AND (K.Type Like 'Törzs%' OR K.TYPE='AmbulansBetegKarton') AND R.RecordID=" & CStr(e.RefId)) : FN = "ALL.GYOGYSZEREK" : FP = "_ALL_GYOGYSZEREK"
				End Select
				' Exit Select leaves the outer Select, and with it the handler, when the patient
				' window is not open.
				frm = NucleusApp.FormMgr.FindForm(FormManager.FormTypes.Patient, RID)
				If frm Is Nothing Then Exit Select
				Dim nt As nedTableView = frm.FindPanel(FN).GetControl(FP, False)
				' Rows are matched on ID = RefId; the handler ends at the first match, so later
				' rows with the same ID are left alone.
				For Each gy As EESZTRec In nt.Rows
					If gy.ID = e.RefId Then
						' Only -1 and 1 change the marker: -1 gives red with "!", 1 gives green
						' with "X". Any other result only sets white text and refreshes the row.
						If e.Result = -1 Then
							gy.EESZT.BackColor = Drawing.Color.Red
							gy.EESZT.Value = "!"
						ElseIf e.Result = 1 Then
							gy.EESZT.BackColor = Drawing.Color.Green
							gy.EESZT.Value = "X"
						End If
						gy.EESZT.ForeColor = Drawing.Color.White
						nt.RefreshTableRow(gy)
						Exit Sub
					End If
				Next
			Case "RS"
				' The prescription is looked up by its ID column. Parent is the patient window id,
				' and RecordID is the row id in the drug tables.
				Dim dr() As Object = NucleusApp.DBConn.RunSqlToRow("SELECT Root, RecordID, Parent, Nap FROM Receptek WHERE ID=" & e.RefId.ToString)
				If dr Is Nothing Then Exit Select
				Dim root As Long = dr(0), RID As Long = dr(1), Parent As Long = dr(2)

				Dim vlf As nedForm = NucleusApp.FormMgr.FindForm(FormManager.FormTypes.Patient, Parent)
				If vlf IsNot Nothing Then
					Dim vl As VizsgalatiLap = vlf.Content
					Dim nt As nedTableView = vl.AllGyogyszerek.Table
					' The all-drugs table is searched first; the acute drugs table is tried only
					' when the record is not found there.
					Dim gy As GyogyszerRec = nt.FindRecord(RID)
					If gy Is Nothing Then
						nt = vl.AkutGyogyszerek.Table
						gy = nt.FindRecord(RID)
					End If
					If gy IsNot Nothing Then
						nedRecept.Gyogyszereles.SetFelirValue(gy, Parent)
						' Here any negative result turns the cell red, and the cell's value is
						' left as it is; SetFelirValue has already run before the colour changes.
						If e.Result < 0 Then
							gy.EESZT.BackColor = Drawing.Color.Red
						ElseIf e.Result = 1 Then
							gy.EESZT.BackColor = Drawing.Color.Green
						End If
						gy.EESZT.ForeColor = Drawing.Color.White
						nt.RefreshTableRow(gy)
					End If
				End If
				' The group prescription window gets the status whether or not the patient window
				' was open.
				If ERCPS IsNot Nothing Then ERCPS.SetStatus(e.RefId, e.Result)
		End Select
	End Sub

#Region "-------------------- BASIC ZERO STUFF --------------------"
    ''' <summary>
    ''' Taken from the shared application object; every handler in this class works through it.
    ''' </summary>
    Private ReadOnly NucleusApp As NucleusApplication = NucleusApplication.NucleusApp
	Private Testing As Boolean = False
	Private PrevELLHELY As String = "1"
    Public Sub New()
        ' Scale factor is DpiX / 96, so a 144 DPI screen gives 1.5 and 96 DPI gives 1. It is set
        ' before the splash screen is shown, and the Using block disposes the Graphics.
        Using gr As Graphics = SplashScreen.CreateGraphics
            NucleusApp.GUI.DPIScale = If(gr.DpiX <> 96, gr.DpiX / 96, 1)
        End Using
        SplashScreen.Show()
        SplashScreen.Update()


		' Menubar events are wired once, here, so each handler runs once per event.
		AddHandler MainMenu.FormLoaded, AddressOf MainMenu_FormLoaded
		AddHandler MainMenu.AppClose, AddressOf MainMenu_AppClose
		AddHandler MainMenu.AboutClicked, AddressOf MainMenu_AboutClicked
		AddHandler MainMenu.SetupBtnClicked, AddressOf MainMenu_SetupBtnClicked
		AddHandler MainMenu.OnLineHelpClicked, AddressOf MainMenu_OnLineHelpClicked
		AddHandler MainMenu.VerzioinfoClicked, AddressOf MainMenu_VerzioinfoClicked
		AddHandler MainMenu.AnyButtonClicked, AddressOf MainMenu_BtnClicked

        '----------------------------Building the Menu -----------------------------------
        DCTRSEL.BeginGroup = True
        DCTRSEL.Enabled = False
        SYNC.Enabled = False
        NUCKOMM.Enabled = False

        EHRDLR.BeginGroup = True
        EHRDLR.Enabled = False
		ERCSND.Enabled = False

        TAJELL.BeginGroup = True
        EMEDW.BeginGroup = True
        EMEDW.Enabled = False
		NUCNET.BeginGroup = True
		NUCNET.Enabled = False
		NUCWEB.Enabled = False

        ' Submenu children are attached before the parents go to AddCommItems, so the parents
        ' reach the menubar with their subitems.
        TAJELL.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {TAJELL_OFF, TAJELL_STATUS})
		TKEXIM.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {TKEXP, TKIMP})
		PACKOM.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {EMAIL})
		'AddHandlers ---- it's possible to make automatic , but... 
		AddHandler NEWNNPL.Click, AddressOf NEWNNPL_Click
		AddHandler DCTRSEL.Click, AddressOf DCTRSEL_Click
		AddHandler SYNC.Click, AddressOf SYNC_Click
		AddHandler NUCNET.Click, AddressOf NucleusNET_Click
		AddHandler TAJELL_OFF.Click, AddressOf TAJELL_OFF_Click
		AddHandler TAJELL_STATUS.Click, AddressOf TAJCheckStatus_Click

        AddHandler EHRDLR.Click, AddressOf EHRDLR_Click
        AddHandler EBEUT.Click, AddressOf EBEUT_Click
		AddHandler ERCSND.Click, AddressOf ERCSND_Click
		AddHandler DIAGON.Click, AddressOf DIAGON_Click
		AddHandler FONIX.Click, AddressOf FONIX_Click
		AddHandler DOKIMP.Click, AddressOf DOKIMP_Click
		AddHandler NUCWEB.Click, AddressOf WebRendelConf_Click
		AddHandler TAJEXP.Click, AddressOf TAJEXP_Click
		AddHandler NUCKOMM.Click, AddressOf NucleusKomm_Click
		AddHandler TKEXP.Click, AddressOf TKEXP_Click
		AddHandler TKIMP.Click, AddressOf TKIMP_Click
		AddHandler EMAIL.Click, AddressOf EMAIL_Click

        ' AddCommItems receives the items in this order; NEWNNPL and DCTRSEL go to the other group
        ' below.
        Me.MainMenu.AddCommItems(New BaseItem() {SYNC, PACKOM, TKEXIM, TAJELL, TAJEXP, EHRDLR, EBEUT, ERCSND, EMEDW, NUCKOMM, FONIX, DIAGON, DOKIMP, NUCNET, NUCWEB})
		MainMenu.AddNoverItems(New BaseItem() {NEWNNPL, DCTRSEL})
		' The open dialog starts with "*.exp" filled in as its file name.
		OpenFileDialog.FileName = "*.exp"

    End Sub

    ''' <summary>
    ''' ButtonItem takes the item name first and the displayed text second; the names are fixed at
    ''' creation because the fields are ReadOnly.
    ''' </summary>
    Private ReadOnly NEWNNPL As ButtonItem = New ButtonItem("NEWNN", "Új nővérnapló bejegyzés")
    Private ReadOnly DCTRSEL As ButtonItem = New ButtonItem("DOCSL", "Rendelésben közreműködő orvos kiválasztása")
    Private ReadOnly SYNC As ButtonItem = New ButtonItem("SYNC", "Szinkronizálás a fő rendszerrel")
    Private ReadOnly PACKOM As ButtonItem = New ButtonItem("PACKOM", "Paciens kommunikáció")
	Private ReadOnly EMAIL As ButtonItem = New ButtonItem("EMAIL", "Körlevél (email) küldése")
	Private ReadOnly TKEXIM As ButtonItem = New ButtonItem("TKEXIM", "Törzskarton küldés / fogadás")
	Private ReadOnly TKEXP As ButtonItem = New ButtonItem("TKEXP", "Törzskarton exportálása fájlba")
	Private ReadOnly TKIMP As ButtonItem = New ButtonItem("TKIMP", "Törzskarton beolvasása fájlból")
    Private ReadOnly TAJELL As ButtonItem = New ButtonItem("TAJELL", "TAJ ellenőrzés")
	Private ReadOnly NUCNET As ButtonItem = New ButtonItem("NUCNET", "Nucleus <NET> szerver státusz")
	Private ReadOnly TAJELL_OFF As ButtonItem = New ButtonItem("TAJELL_OFF", "TAJ ellenőrzés ideiglenesen leállítva")
	Private ReadOnly TAJELL_STATUS As ButtonItem = New ButtonItem("TAJELL_STATUS", "TAJ ellenőrzés státusza")
	Private ReadOnly DIAGON As ButtonItem = New ButtonItem("DIAGON", "Laboradatok letöltése (DIAGON)")
	Private ReadOnly FONIX As ButtonItem = New ButtonItem("FONIX", "FőnixWeb leletbetöltő")

	Private ReadOnly DOKIMP As ButtonItem = New ButtonItem("DOKIMP", "Dokumentumok importálása")
	Private ReadOnly NUCWEB As ButtonItem = New ButtonItem("NUCWEB", "Web Rendelő konfigurálása")

    Private ReadOnly EHRDLR As ButtonItem = New ButtonItem("EHRDLR", "EESZT eKatalógus és eHR Dokumentum keresés")
    Private ReadOnly EBEUT As ButtonItem = New ButtonItem("EBEUT", "EESZT eBeutaló keresés")
    Private ReadOnly ERCSND As ButtonItem = New ButtonItem("ERCSND", "Csoportos eRecept beküldés")
    Private ReadOnly EMEDW As ButtonItem = New ButtonItem("EMEDW", "eMedworks rendszerillesztés")
    Private ReadOnly NUCKOMM As ButtonItem = New ButtonItem("NUCKOMM", "Nucleus kommunikátor (kórházi kapcsolat)")
	Private ReadOnly TAJEXP As ButtonItem = New ButtonItem("TAJEXP", "eMedworks / Teljes TAJ lista készítése")

    ''' <summary>
    ''' The menubar title is paired with the running assembly's version string.
    ''' </summary>
    Friend MainMenu As NucleusMenubar = New NucleusMenubar("Nucleus GP", My.Application.Info.Version.ToString)
    Friend OpenFileDialog As OpenFileDialog = New OpenFileDialog
	Friend FolderBrowserDialog As FolderBrowserDialog = New FolderBrowserDialog

#End Region

#Region "-------------------- COMMON VARIABLES USED BY SEVERAL PARTS --------------------"
	Friend commonBinVersion As String = "" 'Common functions and forms version (should be aligned to common .bin)
	Friend OrvosAdatok As New Orvos("", "")
	Friend Asszisztens As String = ""
	''' <summary>
	''' Users whose level is not Orvos get OrvosAdatok, the stored doctor data, while a doctor gets
	''' their own data from the logged-in user.
	''' </summary>
	Private ReadOnly Property OrvosInfo As Orvos
		Get
			If NucleusApp.LoggedInUser.UserLevel <> UserLevels.Orvos Then Return OrvosAdatok Else Return NucleusApp.LoggedInUser.OrvosInfo
		End Get
	End Property
#End Region

End Class
