' Handles the main menu's events for the partial NucleusCO class: button clicks, application
' close, the About box and the setup button. Button clicks all go through one handler, which takes
' an ID from the command name or item name and dispatches on it. Most entries open a modal dialog
' inside Using. Entries for the eDocument, Gondozasok and calendar windows keep one instance in a
' NucleusApp.AppForms slot, attaching a FormClosed handler on creation and otherwise restoring and
' raising the existing window. Setup and close reread or save shared NucleusApp state afterwards.
Option Strict Off

Imports System.Data.SqlTypes
Imports DevComponents.DotNetBar
Imports telroZo.Nucleus
Imports telroZo.Nucleus.nedRecept
Imports telroZo.Nucleus.EESZT
Imports telroZo.Nucleus.Common
Imports telroZo.Common
Imports telroZo.Common.NedForms
Imports telroZo.Common.nedReports
Imports System.Runtime.CompilerServices
Imports System.Windows.Forms

Partial Public Class NucleusCO

	''' <summary>
	''' Shared service handed to the JarvCheck dialog and to OpenSZNYSearch. It is not assigned in
	''' this file.
	''' </summary>
	Dim EESZT As EESZTService

#Region "Menü kezelés"

	Private Sub MainMenu_BtnClicked(sender As Object, e As EventArgs)
		' A command's name takes priority, so several items bound to one command dispatch the same
		' way. Without a command, the item's own Name is used. Any other sender must be a Control,
		' or the cast raises InvalidCastException.
		Dim ID As String = If(TypeOf sender Is ButtonItem, CType(sender, ButtonItem).Command?.Name, Nothing)
		If ID Is Nothing Then
			ID = If(TypeOf sender Is ButtonItem, CType(sender, ButtonItem).Name, CType(sender, Control).Name)
		End If
		Select Case ID
			Case "TDBtn2"

				NucleusApp.LaunchRTFDoc("rtf_dornyil", 1, NucleusApp.TempRef, 0, OrvosAdatok, "DÖR rendelkezések felülbírálása nyilatkozat", False).Show()

			Case "Btn0104"
				'Statisztikák
				Using StatisztikaForm As New Statisztikak
					StatisztikaForm.ShowDialog()
				End Using

			Case "Btn0105"
				'Fertőző jelentés
				If NucleusApp.DemoMode Then
					MsgBox("A program demó módban fut!" & vbCrLf &
							 "Demó módban ez a funkció nem használható!", vbInformation + vbOKOnly, "Jelentések")
				Else
					' IIf evaluates both branches, so OrvosInfo must be non-null even for level 3
					' users, who get their represented doctor instead of their own stamp number.
					Using FertoJel As New FertozoJelentesForm(IIf(NucleusApp.LoggedInUser.UserLevel = 3,
		  														NucleusApp.LoggedInUser.RepresentedOrvos,
		  														NucleusApp.LoggedInUser.OrvosInfo.PecsetSzam), Testing)
						FertoJel.ShowDialog()
					End Using
				End If

			Case "Btn0106"
				'Export
				Using ExpForm As New ExportData
					ExpForm.ShowDialog()
				End Using

			Case "Btn0501"
				If NucleusApp.AppForms.EDocuments Is Nothing Then
					' The title gets a suffix when EDOC is disabled. The seven column widths line
					' up one-to-one with the seven column headers.
					NucleusApp.AppForms.EDocuments = New TreeNaplo(
							 $"eDokumentum kezelő{IIf(NucleusApp.EDOCEnabled, "", " - nem aktív")}",
							 New String() {"Vezetői alkalmasságik", "", ""}, New String() {"Név (szül.dátum)", "Feladó", "Dok. típus", "", "Dátum", "Dok. státusz", "Utolsó áll."},
							 New Integer() {27, 9, 20, 0, 15, 12, 15}, True, False, True,
							 New String() {"Dokumentum beküldése", "Dokumentum visszavonása", "Dokumentum nyomatása", Nothing, "Feldolgozás ellenőrzés"}, 1)
					AddHandler NucleusApp.AppForms.EDocuments.FormClosed, AddressOf NucleusApp.EDoc_FormClosed
					NucleusApp.AppForms.EDocuments.Show()
				Else
					NucleusApp.AppForms.EDocuments.WindowState = FormWindowState.Normal
					NucleusApp.AppForms.EDocuments.BringToFront()
				End If

			Case "Btn0502"
				Using CSOMEG As New CsoportosValt
					CSOMEG.ShowDialog()
				End Using

			Case "Btn02",
  												  "Btn0305",
  												  "Btn0306"
				' The search dialog is preset to the active employer. A returned ID above zero
				' means a record was chosen, and zero or less cancels the action.
				NucleusApp.AppForms.BetegKereso.SetID = ActiveMunkaltatoID
				Dim Munkaltato As Long = NucleusApp.AppForms.BetegKereso.ShowDlg(keepOpen:=False)
				If Munkaltato > 0 Then
					Select Case ID
						Case "Btn02"
							OpenTorzsKartonByRoot(Munkaltato)
						Case "Btn0305",
							 "Btn0306"
							' Only user levels 2 and below may start new sheets. Higher levels get
							' a refusal message and nothing opens.
							If NucleusApp.LoggedInUser.UserLevel <= 2 Then
								If ID = "Btn0305" Then
									UjAlkalmassagiLap(Munkaltato)
								Else
									UjVizsgalatiLap(Munkaltato)
								End If
							Else
								MsgBox("Asszisztensi belépéssel nem lehet új vizsgálati lapot kezdeni!", vbExclamation + vbOKOnly, "Alacsony jogosultsági szint")
							End If
					End Select
				End If

			Case "Btn0309"
				'Gondozások
				If NucleusApp.AppForms.Gondozasok Is Nothing Then
					NucleusApp.AppForms.Gondozasok = New Naplo("Gondozott munkavállalók",
										lockable:=False, CheckBoxes:={"Lezárt gondozások is"},
										leftRight:=False, UseDateButtons:=True, rightClickCopy:=False, IsForUserReadState:=False, UseTransactions:=True,
										SearchFunct:=False, buttons:={"Új ellátás", "Gondozás lezárás", Nothing, Nothing, "Lista nyomatása"}, FontDecriptor:=Nothing, StartupLayout:=Nothing, Connection:=-1, AllowIOFiltering:=False)
					AddHandler NucleusApp.AppForms.Gondozasok.FormClosed, AddressOf NucleusApp.Gondozasok_FormClosed
					NucleusApp.AppForms.Gondozasok.Show()
				Else
					NucleusApp.AppForms.Gondozasok.WindowState = FormWindowState.Normal
					NucleusApp.AppForms.Gondozasok.BringToFront()
				End If

			Case "Btn0311",
					 "Btn0399"
				' One dialog serves both buttons. Btn0311 passes True, which selects the recording
				' mode and its title, while Btn0399 gets search mode.
				Dim CoVScreen As Boolean = ID = "Btn0311"
				Using NEKS As New JarvCheck(
					CStr(IIf(CoVScreen, "CoVid'19 gyorsteszt eredmény rögzítése. Csak a (saját) szolgáltató által elvégzett vizsgálat rögzíthető!",
													"CoVid'19 mikrobiológiai (PCR) valamint gyorsteszt eredmények keresése")),
					CoVScreen, EESZT)
					AddHandler NEKS.SearchForPatient, AddressOf NucleusApp.PatientSearch
					NEKS.ShowDialog()
					' The handler is detached once the modal dialog returns, before Using disposes
					' the dialog.
					RemoveHandler NEKS.SearchForPatient, AddressOf NucleusApp.PatientSearch
				End Using

			Case "Btn04"
				UjDolgozo()

			Case "Btn05"
				Cegek()

			Case "Btn0601" ' Receptírás
				nedReceptForm.OpenGyKereso()

			Case "Btn0606" ' Egészségügyi szolgáltatási szerződések
				EESZTService.OpenSZNYSearch(EESZT)

			Case "Btn07"
				'Naptár
				If NucleusApp.AppForms.Naptar Is Nothing Then
					NucleusApp.AppForms.Naptar = New NaptarForm
					AddHandler NucleusApp.AppForms.Naptar.FormClosed, AddressOf NaptarW_Closed
					NucleusApp.AppForms.Naptar.Show()
				Else
					NucleusApp.AppForms.Naptar.WindowState = FormWindowState.Normal
					NucleusApp.AppForms.Naptar.BringToFront()
				End If

			Case "Btn12" ' EESZT
				EESZTLogin()

			Case "Btn13"
				' When FullBackup returns False, the handler exits without refreshing the backup
				' info.
				If Not NucleusApp.FullBackup Then Exit Sub  ' Biztonsági mentés
				Program.CO.UpdateBackupInfo()

			Case "Btn23" ' Commbutton
				Commbutton_ButtonClick()

		End Select
	End Sub
#End Region

	Private Sub MainMenu_AppClose(sender As Object, e As EventArgs)
		Dim ToClose As Boolean
		' Unsaved changes in any open form switch the prompt to the stronger warning about closing
		' without saving.
		If NucleusApp.FormMgr.AnyFormChanged Then
			ToClose = NucleusApplication.ShowYesNoQuestion("Kilépés a programból", "Biztos, hogy mentés nélkül bezár minden ablakot, és kilép a programból?")
		Else
			ToClose = NucleusApplication.ShowYesNoQuestion("Kilépés a programból", "Biztos, hogy ki akar lépni a programból?")
		End If
		If ToClose Then
			If Not NucleusApp.UseACLs Then
				' Both sides are year-first, zero-padded strings, so string comparison follows
				' calendar order. The warning appears when the stored LastBackup sorts before the
				' day five days ago. This check is skipped when ACLs are in use.
				If Today.AddDays(-5).ToString("yyyy.MM.dd") > NucleusApp.DBConn.GetConfig("LastBackup") Then NucleusApplication.ShowWarrning("Hiányzó biztonsági mentés", "Az utolsó mentés már több mint 5 napos!!! Kérem a központi számítógépen végezze el a rendszer biztonsági mentését.")
			End If

			' The layout is saved before JumpOut so that it persists when the application leaves.
			NucleusApp.SaveLayout()

			NucleusApplication.JumpOut(MainMenu)
		End If
	End Sub

	Private Sub MainMenu_AboutClicked(sender As Object, e As EventArgs)
		Dim RsecVers As String = nedRecept.GetDLLVersion()
		Dim DLLVers As String = EESZTService.GetDLLVersion
		Dim AboutBox As New SplashScreen
		' An empty common binary version is shown as a not-installed notice rather than a blank.
		AboutBox.ShowAbout(RsecVers, If(commonBinVersion = "", "NINCS TELEPÍTVE!", commonBinVersion), DLLVers)
		' The splash form is not in a Using block, so it is disposed explicitly after ShowAbout
		' returns.
		AboutBox.Dispose()
	End Sub

	Private Sub MainMenu_SetupBtnClicked(sender As Object, e As EventArgs)
		' Level 0 users get no response from the setup button.
		If NucleusApp.LoggedInUser.UserLevel > 0 Then
			Using BeallitasokForm As New Beallitasok
				BeallitasokForm.ShowDialog()
			End Using

			' After the setup dialog closes, values it may have changed are reloaded. These are
			' the PUPHA date from the Config table, user parameters, licence, archive file and
			' menu style.
			NucleusApp.PuphaDBDate = NucleusApp.DBConn.RunScalarQry("SELECT ConfigString From Config WHERE ConfigPar='PUPHA_Dátum'")

			NucleusApp.LoadUserPars(OrvosAdatok.Nev, "CO")

			LoadAndSetLicence()
			NucleusApp.SetArchiveFile()
			MainMenu.BarStyle = NucleusApp.GUI.MenuStyle
		End If
	End Sub

End Class
