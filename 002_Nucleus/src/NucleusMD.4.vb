' Handles several screens and documents of the main application form: update and database-version
' checks at startup, changing a patient's TAJ number and active/passive status, and opening the
' patient's main card. NewReport and NewRtfDoc work out a root ID and a source record from
' whatever called them, launch the report or RTF document, and fill its fields through
' CollectFormData. RTF documents get template menus; RtfSablonCallBack fills the fields of a
' chosen template, and RtfDocMenuItemClick inserts prepared blocks of patient data by menu code.
' All database access goes through the shared NucleusApp.DBConn connection.
Imports DevComponents.DotNetBar
Imports System.Drawing.Printing
Imports telroZo.Common.nedReports
Imports telroZo.Common.nedForms
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Imports System.IO
Imports System.Windows.Forms.Application
Imports System.Reflection
Imports telroZo.Nucleus.nedRecept
Imports telroZo.Nucleus.nedRecept.ReceptPrintQueue
Imports telroZo.Nucleus.Common.AutoUpdate
Imports telroZo.Nucleus.EESZT

Partial Public Class NucleusMD


	''' <summary>
	''' Runs after a template from the document's template menu is applied. It gathers the panel
	''' data for exactly the control words the document contains, then replaces each word with its
	''' matching value.
	''' </summary>
	Private Sub RtfSablonCallBack(ByVal sender As Object, ByVal e As EventArgs)
		Dim document As RTFDocument = sender
		Dim Fields As List(Of String) = document.GetControlWords()
		Dim CollectedFormData() As String = CollectFormData(document.GetReportPanel, Fields, document.Title, document.RecordID, document.RootID, document.ParentID)
		document.ReplaceControlWords(Fields, CollectedFormData)
	End Sub

	Private Sub AutUpdateStarter(ByVal PreRelease As Boolean, ByVal path As String)
		' The program itself is checked under a name built from the part of the config file name
		' before its first dot (for example "Main.config" gives "Main"). The common libraries are
		' then checked separately against commonBinVersion. If either check returns True, the
		' application exits through JumpOut.
		If CheckForUpdate(My.Resources.WebResources & "Update/Nucleus.MD.update.xml", "Nucleus MD" & path, My.Application.Info.Version.ToString, Nothing, NucleusApp.AppConfigFile.Split("."c)(0)) Then
			NucleusApplication.JumpOut(MainMenu)
		End If
		If CheckForUpdate(My.Resources.WebResources & "Update/Nucleus.MD.update.xml", "Nucleus közös könyvtárak", commonBinVersion, Nothing, Nothing) Then
			NucleusApplication.JumpOut(MainMenu)
		End If
	End Sub

	Private Sub TAJChange(ByVal tForm As nedForm, ByVal MTB As telroZo.Common.nedForms.Controls.nedTextInput)
		If tForm.RootPanel = "REGISZTER" Then
			Using dlg As New PanelDialog("TAJ szám megváltoztatása", "TAJChange", 0, AddressOf CallBack, True, NucleusApp.GUI.KartScale, NucleusApp.GUI.DPIScale)
				If dlg.ShowDialog = DialogResult.OK Then
					Dim TajStr As String = dlg.GetDialogPanel.GetControlValue("TAJSZAM")
					' The accepted input has 11 characters, nine digits in three groups with two
					' spaces, as the "000 000 000" literal shows. The all-zero number is rejected.
					If TajStr.Length = 11 And TajStr <> "000 000 000" Then
						Dim CheckTAJ As Object = NucleusApp.DBConn.RunScalarQry("SELECT Root FROM TAJ WHERE TAJ='" & TajStr.Replace("'", "''") & "'")
						' If the number is already stored for any record, nothing is changed.
						If CheckTAJ IsNot Nothing Then
							MsgBox("A megadott TAJ szám már szerepel az adatbázisban, a hozzárendelés nem lehetséges!", vbExclamation, "TAJ változtatás")
						Else
							' For numbers starting with 8, 7 or 6, no row is written to the TAJ
							' table; only the form field is set and saved. For other numbers, any
							' earlier TAJ row of this patient is deleted first, so the patient
							' keeps only one row.
							If TajStr(0) <> "8" And TajStr(0) <> "7" And TajStr(0) <> "6" Then
								Dim TajRoot As Long = tForm.FindPanel("REGISZTER").RecordID
								NucleusApp.DBConn.RunSqlCmd("DELETE FROM TAJ WHERE ROOT=" & TajRoot)
								NucleusApp.DBConn.RunSqlCmd("INSERT INTO TAJ (ROOT, TAJ) VALUES(" & TajRoot & ",'" & TajStr.Replace("'", "''") & "')")
							End If
							MTB.Text = TajStr
							tForm.FindPanel("SZEMADAT").SavePanel()
						End If
					End If
				End If
			End Using
		End If
	End Sub

	Private Sub PrintReceptNyilatkozat(ByVal root As Long, ByVal parent As Long)
		' With EGYSEEnabled, the RTF statement path is used. Otherwise, the user picks a copy
		' count and the statement goes to the printer set in AppConfig.VPrinter, with its
		' orientation, offsets and page-size setting.
		If NucleusApp.EGYSEEnabled Then
			ReceptPrintQueue.PrintRtfNyilatkozat(root, parent)
		Else
			Using NyomtatniDlg As New telroZo.Common.nedReports.PrintQty
				If NyomtatniDlg.ShowDialog = Windows.Forms.DialogResult.OK Then
					RcptPrintQueue.PrintNyilatkozat(NucleusApp.AppConfig.VPrinter.PrinterName, 2009, NucleusApp.AppConfig.VPrinter.Landscape, NucleusApp.AppConfig.VPrinter.OffsetX, NucleusApp.AppConfig.VPrinter.OffsetY, NucleusApp.AppConfig.VPrinter.DoNotOverridePrinterPageSize, Convert.ToInt32(NyomtatniDlg.Quantity.Value))
				End If
			End Using
		End If
	End Sub

	Private Sub CheckDBVer()
		' If the Config table has no MinSWVersion row, a default row is inserted so the later
		' comparison always has a value.
		NucleusApp.DBVersion = NucleusApp.DBConn.RunScalarQry("SELECT ConfigString From Config WHERE ConfigPar='DBVersion'")
		Dim MinSWVersion As String = NucleusApp.DBConn.RunScalarQry("SELECT ConfigString From Config WHERE ConfigPar='MinSWVersion'")
		If MinSWVersion Is Nothing Then
			NucleusApp.DBConn.RunSqlCmd("INSERT Into Config (ConfigPar, ConfigString) Values ('MinSWVersion','1.0.0.9')")
			MinSWVersion = "1.0.0.9"
		End If
		' On a mismatch, the updater dialog runs the commands embedded in the assembly and returns
		' the resulting version. An empty result ends the application.
		If NucleusApp.DBVersion <> My.Resources.ExpectedDBVersion Then
			Dim UpdateDlg As New telroZo.Nucleus.Common.DBUpdater
			Using SR As New StreamReader(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Nucleus.MD_DBUpdateCommands.txt"))
				NucleusApp.DBVersion = UpdateDlg.ShowDialog(SR)
			End Using
			UpdateDlg.Dispose()
			If NucleusApp.DBVersion = "" Then
				NucleusApplication.JumpOut(MainMenu)
			End If
		End If
		' If the versions still differ after the update, CompareVersions decides the outcome. A
		' result of -1 for expected vs. actual stops the program. Otherwise, the stored minimum
		' software version is compared with the running version: -1 stops the program, and any
		' other result only warns and lets it continue.
		If NucleusApp.DBVersion <> My.Resources.ExpectedDBVersion Then
			If AutoUpdate.CompareVersions(My.Resources.ExpectedDBVersion, NucleusApp.DBVersion) = -1 Then
				MsgBox("Az adatbázis verziószáma eltér a program által elvárt adatbázis verziótól." & vbCrLf & "Valószínűleg hiba történt a legutóbbi frissítés közben." & vbCrLf & "Kérjük vegye fel a kapcsolatot a telroZo Services Kft. Ügyfélszolálatával!", vbCritical, "Adatbázis verzió eltérés")
				NucleusApplication.JumpOut(MainMenu)
			Else
				If CompareVersions(MinSWVersion, My.Application.Info.Version.ToString) = -1 Then
					MsgBox("Az adatbázis verziószáma újabb mint a program által megkívánt adatbázis verzió!" & vbCrLf & "Valószínűleg ezen a gépen egy vagy több programfrissítés még nem történt meg." & vbCrLf & "A minimum szükséges szoftververzió: " & MinSWVersion & vbCrLf & "Ezzel a verzióval az adatbázis nem használható, kérjük pótolja a szükséges frissítéseket!", vbCritical, "Adatbázis verzió eltérés")
					NucleusApplication.JumpOut(MainMenu)
				Else
					MsgBox("Az adatbázis verziószáma újabb mint a program által ismert adatbázis verzió!" & vbCrLf & "Valószínűleg ezen a gépen egy vagy több programfrissítés még nem történt meg." & vbCrLf & "Kérjük minnél előbb pótolja a hiányzó frissítéseket!", vbCritical, "Adatbázis verzió eltérés")
				End If
			End If
		End If
		' The connection is opened only after the version checks, so a program with a wrong
		' database version exits before connecting.
		NucleusApp.DBConn.Connect(True, Nothing)
	End Sub

	Private Sub ChangeStatus(ByVal nPanel As nedFormPanel)
		Dim nForm = DirectCast(nPanel.FindForm, nedForm)
		If nForm IsNot Nothing Then
			Dim RegPanel As nedFormPanel = nForm.FindPanel("REGISZTER")
			' An empty PASSZIV field means the patient is active. A filled field means passive,
			' and the button sets it back to empty after the user confirms.
			If RegPanel.GetControlValue("PASSZIV") = "" Then
				'passzívvá nyilatkoztatjuk
				Using PasszivDlg As New ValasztasDlg
					Dim PasszivResult As Integer = PasszivDlg.ShowDialog("Passzíválás oka", NucleusApp.GUI.DPIScale, "Elhalálozás", "Egyéb")
					' Choice 1 ("Elhalálozás") stores "Elhunyt", and any other positive choice
					' stores "Passzíválva". A result of 0 or less, meaning the dialog was
					' cancelled, leaves the field unchanged.
					If PasszivResult > 0 Then RegPanel.SetControlValue("PASSZIV", IIf(PasszivResult = 1, "Elhunyt", "Passzíválva"))
				End Using
			Else
				If MsgBox("Biztos, hogy visszaállítja a paciens státuszát aktívra?", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
					RegPanel.SetControlValue("PASSZIV", "")
				End If
			End If
		End If
	End Sub

	Friend Sub OpenTorzsKartonByRoot(ByVal ROOTID As Long)
		Dim TorzsID As Long = GetTorzsKartonIDbyRoot(ROOTID)
		If TorzsID > 0 Then
			OpenKarton(TorzsID)
		End If
	End Sub

	''' <summary>
	''' Returns the card of type "Törzskarton…" or "AmbulansBetegKarton" for the root. A root of 0
	''' or less returns the default 0, which OpenTorzsKartonByRoot treats as "no card".
	''' </summary>
	Friend Function GetTorzsKartonIDbyRoot(ByVal ROOTID As Long) As Long
		If ROOTID > 0 Then
			Return NucleusApp.DBConn.RunScalarQry("SELECT RecordID FROM Kartonok WHERE ROOT=" & ROOTID & " AND (Type like 'Törzskarton%' OR Type = 'AmbulansBetegKarton')")
		End If
	End Function

	Friend Function NewReport(ByVal sender As Object, ByVal RName As String, Optional ByVal RVersion As Integer = 1, Optional ByVal VizsglapNeeded As Boolean = False, Optional ByVal ReportTitle As String = Nothing) As nedReportForm
		Dim RootID As Long
		Dim SourceID As Long
		Dim nPanel As nedFormPanel
		Dim nForm As nedForm
		Dim repName As String = RName
		Dim repVer As Integer = RVersion
		' The sender can be a root ID given as a Long (no form and no source record), a nedForm,
		' or a control whose form is found with FindForm.
		If TypeOf sender Is Long Then
			RootID = sender
			SourceID = 0
			nForm = Nothing
		Else
			If TypeOf sender Is nedForm Then
				nForm = sender
			Else
				nForm = sender.FindForm
			End If
			' When an examination sheet is needed, the SZURNAPLO panel is tried first, then
			' BETEGFORGNAPLO. An unsaved sheet (RecordID 0) stops the report. If neither panel
			' exists, RootID and SourceID stay 0.
			If VizsglapNeeded And nForm IsNot Nothing Then
				nPanel = nForm.FindPanel("SZURNAPLO")
				If nPanel Is Nothing Then nPanel = nForm.FindPanel("BETEGFORGNAPLO")
				If nPanel IsNot Nothing Then
					If nPanel.RecordID > 0 Then
						RootID = nForm.ExtraID
						SourceID = nPanel.RecordID
					Else
						MsgBox("A dokumentum készítése előtt a vizsgálati lapot el kell menteni!", vbExclamation, "Dokumentum készítés")
						Return Nothing
					End If
				End If
			Else
				RootID = nForm.ExtraID
				SourceID = 0
			End If
		End If
		Dim RepForm As Object = NucleusApp.LaunchReport(repName, repVer, RootID, SourceID, ReportTitle, False)
		If RepForm IsNot Nothing Then
			' Fills the report's form fields from the panel data. FINDRISC2 reports then get extra
			' values from the calling form. The report is registered with FormMgr after it is
			' shown.
			Dim CollectedFormData() As String = CollectFormData(RepForm.GetReportPanel, RepForm.GetFormFields, RepForm.Title, RepForm.RecordID, RepForm.RootID, RepForm.ParentID)
			If CollectedFormData IsNot Nothing Then RepForm.PopulateFormFields(CollectedFormData)
			If RepForm.ReportName = "FINDRISC2" Then FillFindRisc(RepForm, nForm)
			RepForm.Show()
			NucleusApp.FormMgr.Add(RepForm)
		End If
		Return RepForm
	End Function


	Friend Function NewRtfDoc(ByVal sender As Object, ByVal RName As String, ByVal RVersion As Integer, ByVal VizsglapNeeded As Boolean, Optional ByVal ReportTitle As String = Nothing) As RTFDocument
		Dim RootID As Long
		Dim SourceID As Long
		Dim nPanel As nedFormPanel
		Dim nForm As nedForm
		Dim repName As String = RName
		Dim repVer As Integer = RVersion
		Dim RepForm As RTFDocument = Nothing
		If TypeOf sender Is Long Then
			RootID = sender
			SourceID = 0
			nForm = Nothing
		Else
			If TypeOf sender Is nedForm Then
				nForm = sender
			Else
				' Unlike NewReport, the null-conditional operators here let a Nothing sender pass
				' through, with root 0.
				nForm = sender?.FindForm
			End If
			If VizsglapNeeded And nForm IsNot Nothing Then
				nPanel = DataModel.Base.Karton.GetRootPanel(nForm)
				If nPanel IsNot Nothing Then
					If nPanel.RecordID > 0 Then
						RootID = nForm.ExtraID
						SourceID = nPanel.RecordID
					Else
						MsgBox("A dokumentum készítése előtt a vizsgálati lapot el kell menteni!", vbExclamation, "Dokumentum készítés")
						Return Nothing
					End If
				End If
			Else
				RootID = If(nForm?.ExtraID, 0L)
				SourceID = 0
			End If
		End If
		' The document is shown before its text fields are collected and filled.
		RepForm = NucleusApp.LaunchRTFDoc(repName, repVer, RootID, SourceID, OrvosAdatok, ReportTitle, False)
		If RepForm IsNot Nothing Then
			RepForm.Show()
			Dim CollectedFormData() As String = CollectFormData(RepForm.GetReportPanel, RepForm.GetTextFields, RepForm.Title, RepForm.RecordID, RepForm.RootID, RepForm.ParentID)
			If CollectedFormData IsNot Nothing Then RepForm.PopulateTextFields(CollectedFormData)
			NucleusApp.FormMgr.Add(RepForm)
			' The template menu depends on the name prefix. "rtf_Beut" and "rtf_Igaz" load
			' templates from the dictionary table, under RTFSablonokB and RTFSablonokI, and fill
			' them through RtfSablonCallBack. "rtf_LBeut" uses lab templates without a callback
			' and disables the request-template menu item.
			If repName.StartsWith("rtf_Beut") Then
				If NucleusApp.GlobalOptions.UseEBeut Then RepForm.EnableEESZT(False)
				RepForm.ConfigureMenuItems(True, True, True)
				RepForm.AddSablonokMenu(NucleusApp.DBConn.RunSqlToList($"SELECT Code FROM {NucleusApp.SzotarTable} WHERE Name='RTFSablonokB' ORDER BY Code"), AddressOf RtfSablonCallBack)
			ElseIf repName.StartsWith("rtf_LBeut") Then
				RepForm.DisableEditMenuItems("Vizsgálatkérő sablonok")
				RepForm.AddSablonokMenu(Sablonok.GetList("LaborSablonE", False), Nothing)
			ElseIf repName.StartsWith("rtf_Igaz") Then
				RepForm.ConfigureMenuItems(True, False, True)
				RepForm.AddSablonokMenu(NucleusApp.DBConn.RunSqlToList($"SELECT Code FROM {NucleusApp.SzotarTable} WHERE Name='RTFSablonokI' ORDER BY Code"), AddressOf RtfSablonCallBack)
			End If
		End If
		Return RepForm
	End Function


	Private Sub RtfDocMenuItemClick(ByVal doc As RTFDocument, ByVal item As String)
		Dim Insert As String = ""
		Dim CrLFatEnd As Boolean = True
		' Each menu code maps to one block of patient or sheet data. Codes "GYT", "31" and "32"
		' are inserted without a trailing line break. Code "12" and any unknown code insert
		' nothing, because the empty string is skipped below.
		Select Case item
			Case "GYT"
				Insert = BeutGyorsTolt(doc.RootID, doc.ParentID, doc.GetReportPanel)
				CrLFatEnd = False
			Case "31" ''"Gyógyszerkölték lista"
				Insert = GyszerLists.CreateAllGyListRTF(Nothing, NucleusApplication.CreateAllGyogyszerList(doc.RootID, False))
				CrLFatEnd = False
			Case "32" ''"Segédeszközök"
				Insert = GyszerLists.CreateAllSegEszkListRTF(Nothing, Person.AllSegedeszkList(doc.RootID))
				CrLFatEnd = False
			Case "21" ''"Panaszok"
				Insert = DataModel.Kartonok.VizsgalatiLap.GetPanaszok(doc.ParentID, True)
			Case "22" ''"Vizsgálatok"
				Insert = DataModel.Kartonok.VizsgalatiLap.GetVizsgalatokFormatted(doc.ParentID, True)
			Case "23" ''"Orvosi vélemény"
				Insert = DataModel.Kartonok.VizsgalatiLap.GetOrvosiVelemeny(doc.ParentID, True)
			Case "26" ''"Egész vizsgálati lap"
				Insert = DataModel.Kartonok.VizsgalatiLap.GetVizsgLapRtf(doc.RootID, doc.ParentID, Nothing, NucleusApp.GUI.RTFDocDefaultFont.FontFamily.Name, CInt(NucleusApp.GUI.RTFDocDefaultFont.Size))
			Case "15" ''"Alapstátusz""
				Insert = FormatAlapstatuszRTF(Person.GetLastStatus(doc.RootID))
			Case "11" '"Korelózményszűrés"
				Insert = GetKorelozmenyStr(doc.RootID, True)
			Case "12" ''"Aktuális panaszok"
				Insert = ""
			Case "13" ''"Krónikus betegség lista"
				Insert = FormatKronbetegsList(GetKronbetegsList(doc.RootID), True)
			Case "24" ''"Aktuális diagnózisok"
				Insert = NucleusApp.FormatDiagList(DataModel.Kartonok.VizsgalatiLap.GetAktualisDiagList(doc.ParentID), True)
			Case "14" ''"Allergia lista"
				Insert = FormatAllergiakList(GetAllergiakList(doc.RootID), True)
			Case "25" ''"Gyógyszerlista"
				' Code "25" inserts two blocks: the list of prescribed medicines, with a line
				' break, and then the therapy text through the common insert below.
				Insert = NucleusApp.FormatGyszerList("Aktuálisan rendelt gyógyszerek, készítmények", DataModel.Kartonok.VizsgalatiLap.FelirtGyogyszerList(doc.ParentID), True)
				doc.InsertText(Insert, telroZo.Nucleus.Common.RTFDocument.FontStyle.Default_Style, True)
				Insert = DataModel.Kartonok.VizsgalatiLap.GetTerapia(doc.ParentID, True)
		End Select
		If Not String.IsNullOrEmpty(Insert) Then
			Call doc.InsertText(Insert, telroZo.Nucleus.Common.RTFDocument.FontStyle.Default_Style, CrLFatEnd)
		End If
	End Sub

	''' <summary>
	''' Reads the saved data XML of the patient's "Korelozm" record. The RTF flag chooses between
	''' the KORELOZMENYEK attribute and the _KORELOZMENYEK attribute. If there is no data, it
	''' returns an empty string.
	''' </summary>
	Private Function GetKorelozmenyStr(ByVal RootID As Long, ByVal ReturnAsRtf As Boolean) As String
		Dim returndata As Object = ""
		Dim dataXml As String = NucleusApp.DBConn.GetDataXML("RecordType='Korelozm' and Root = " & RootID)
		If Not String.IsNullOrEmpty(dataXml) Then
			If ReturnAsRtf Then
				returndata = XmlFunctions.GetXMLAttribute(dataXml, "KORELOZMENYEK")
			Else
				returndata = XmlFunctions.GetXMLAttribute(dataXml, "_KORELOZMENYEK")
			End If
		End If
		Return returndata
	End Function

End Class
