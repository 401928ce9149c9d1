' Handles F2 list popups on form panels, creates and saves prescriptions, builds journal serial
' numbers, reads diagnosis lists, deletes referral documents and checks typed BNO and institution
' codes against lookup tables. F2Lists chooses a list source from the event, queries it, and shows
' a popup or falls back to F1Lists when nothing was loaded. UjGyszer builds a nedRecept and its
' form and wires the form's events to SaveRecept and Recept_BNO_F2. SaveRecept may call
' SaveMagisztr, writes the Data and Receptek rows, and keeps a calendar event keyed by "G" and the
' record ID. Both serial builders make sure a Series row exists before asking for the next counter
' value.
Option Explicit On

Imports System.ComponentModel
Imports System.Data.OleDb
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.Common.DataModel.Kartonok
Imports telroZo.Nucleus.Common.MacroFunctions
Imports telroZo.Nucleus.Common.PraxisCalendar
Imports telroZo.Nucleus.Common.XmlFunctions
Imports telroZo.Nucleus.nedRecept
Imports telroZo.Nucleus.EESZT
Imports System.Xml.Serialization

Partial Public Class NucleusUGY

#Region "Eventhandler procedures"

	''' <summary>
	''' Picks the list source from e.Source, or from e.Message for the two macro messages, and loads
	''' it into Lst. Cases that only open a dialog (CSALADI_NEV, KGY_KOD) leave Lst as Nothing, so
	''' F1Lists is still called after them.
	''' </summary>
	Private Sub F2Lists(ByVal tPanel As nedFormPanel, ByVal tForm As Object, ByVal e As oEventArgs)

		Dim Lst As List(Of String) = Nothing
		Dim mode As nedPopup.ListMode = nedPopup.ListMode.None
		Dim CallbackSender As EventHandler = AddressOf NucleusApp.F2PopupCallback
		Dim ListSrc As String = e.Source

		If e.Message = "TorzsLapMakrok" Or e.Message = "VizsLapMakrok" Then ListSrc = e.Message

		' BNO fields on panels whose name starts with Tovabbkuld, or is ORVOSIVELEMENY or
		' TAPPENZNAPLO, are sent to the BNO_V option lists instead of the full BNO table.
		If (ListSrc = "BNO" Or ListSrc = "BNO_NEV") And
			(tPanel.Name.StartsWith("Tovabbkuld") Or
			 tPanel.Name = "ORVOSIVELEMENY" Or tPanel.Name = "TAPPENZNAPLO") Then ListSrc = "BNO_V"

		Select Case ListSrc

			' Opens the patient search; a return value above zero is the chosen record ID, used
			' both for the Person and for the Data lookups below.
			Case "CSALADI_NEV" ' Beteg betöltő
				Dim i = NucleusApp.AppForms.BetegKereso.ShowDlg(False)
				If i > 0 Then
					Dim P As Person = Person.GetPerson(i, True)
					' Splits at the first space: "AB CD EF" gives "AB" and "CD EF". With no space,
					' or a space at index 0, the whole name goes into CSALADI_NEV.
					Dim FirstSpace = P.Nev.IndexOf(" ")
					If FirstSpace > 0 Then
						tPanel.SetControlValue("CSALADI_NEV", P.Nev.Substring(0, FirstSpace))
						tPanel.SetControlValue("KERESZTNEV", P.Nev.Substring(FirstSpace + 1))
					Else
						tPanel.SetControlValue("CSALADI_NEV", P.Nev)
					End If
					' Takes the first four characters of SzulIdo, so SzulIdo must have at least
					' four characters or Substring throws.
					tPanel.SetControlValue("SZULETETT", P.SzulIdo.Substring(0, 4))
					Dim KorKar As String = NucleusApp.DBConn.GetDataXML("ID = " & i)
					If GetXMLAttribute(KorKar, "KIJELENT_JC") = "Meghalt" Then _
						tPanel.SetControlValue("ELHUNYT", Mid(GetXMLAttribute(KorKar, "KIJELENT_IDO"), 1, 4))
					KorKar = NucleusApp.DBConn.GetDataXML("RecordType='KronBetegs' AND Root = " & i)
					' With no KronBetegs record the chronic disease listview is left unchanged.
					If String.IsNullOrEmpty(KorKar) Then Exit Select
					tPanel.PopulateListview("KRON_BETEGSEGEK", GetXMLAllListItems(KorKar, "KRON_BETEGSEGEK"), Nothing)
				End If

			Case "INTEZMENY"
				Lst = NucleusApp.DBConn.RunSqlToList("SELECT DISTINCT MEGYE FROM INTEZMENYEK ORDER BY MEGYE")

			Case "VIZSGALATOK"
				Lst = NucleusApp.DBConn.RunSqlToList("SELECT Value FROM Lists WHERE Name='VIZSGALATOK_2' ORDER BY Value")

			Case "BNO", "BNO_NEV"
				Lst = NucleusApp.DBConn.RunSqlToList("SELECT BNO + ' - ' + NEV FROM BNO WHERE JEL='FCS' ORDER BY BNO")

			Case "BNO_V" ' Vizsgálati lap/Ellátás BNO kiválasztása F2-vel
				If tPanel.Name = "ORVOSIVELEMENY" Then
					Lst = NucleusApp.DBConn.RunSqlToList("SELECT Code FROM Lists WHERE Name='ExtBNOOpciok' ORDER BY Code")
				Else
					Lst = NucleusApp.DBConn.RunSqlToList("SELECT Code FROM Lists WHERE Name='BNOOpciok' ORDER BY Code")
				End If

			Case "TorzsLapMakrok"
				Lst = CreateMakroList("1")
				CallbackSender = AddressOf ProcessMakro

			Case "VizsLapMakrok"
				Lst = CreateMakroList("2")
				CallbackSender = AddressOf ProcessMakro

			Case "KGY_KOD"
				NucleusApplication.ShowPopup(New IntezmenyKereso(CType(e.Target, Control), NucleusApp.SzolgaltatoAdatok.Megye, "JAR"), CType(e.Target, Control))

			Case Else
				' Any other source is looked up in LISTS. Only TwoLevel lists produce distinct
				' Code values; every other type leaves Lst empty and falls through to F1Lists.
				Dim Dummy As String = NucleusApp.DBConn.RunScalarQry("SELECT ListType FROM LISTS WHERE Name='" & Replace(ListSrc, "'", "''") & "'")
				If Dummy = "TwoLevel" Then
					Lst = NucleusApp.DBConn.RunSqlToList("SELECT Distinct Code FROM LISTS WHERE " & "Name='" & Replace(ListSrc, "'", "''") & "' ORDER BY Code")
				End If
		End Select

		If Lst Is Nothing OrElse Lst.Count <= 0 Then
			F1Lists(tPanel, tForm, e)
		Else
			' The popup is named after the source plus "_P", for example "BNO_V" becomes
			' "BNO_V_P".
			ListSrc = ListSrc & "_P"
			NucleusApplication.ShowPopup(mode, Lst, ListSrc, CType(e.Target, Control), nedPopup.SelectionAction.InsertToCursor, CallbackSender)
			Lst.Clear()
		End If

	End Sub

	''' <summary>
	''' Returns the first character of the key, its last five characters and the counter padded to
	''' three digits. Key "K12345" with counter 7 gives "K12345" + "007". Counter 1234 keeps only
	''' "234", because Right takes three characters.
	''' </summary>
	Private Function NewNoverNaploSorszam(ByVal NaploKey As String) As String

		Dim iVanE As String = NucleusApp.DBConn.RunScalarQry("SELECT 1 FROM Series WHERE SerieName='" & NaploKey & "'")
		' Creates the series at counter 0 when it is missing, so GetNewSerieNum always has a row
		' to advance.
		If iVanE Is Nothing Then
			NucleusApp.DBConn.RunSqlCmd("INSERT INTO Series (SerieName, Counter) Values('" & NaploKey & "',0)")
		End If
		Dim n As Integer = NucleusApp.DBConn.GetNewSerieNum(NaploKey)

		' A counter of zero or less yields Nothing instead of a serial.
		If n > 0 Then
			Return (NaploKey.Chars(0) & Right(NaploKey, 5) & Right("00" & n, 3))
		Else
			Return Nothing
		End If

	End Function

	''' <summary>
	''' Joins VolNr (or "0" when VolNr is not one character), the last four characters of the key,
	''' Workplacecode and the three-digit counter. Key "K1234567", VolNr "3", Workplacecode "W", n =
	''' 12 gives "34567W012".
	''' </summary>
	Private Function NewNaploSorszam(ByVal NaploKey As String) As String

		Dim iVanE As String = NucleusApp.DBConn.RunScalarQry("SELECT 1 FROM Series WHERE SerieName='" & NaploKey & "'")
		If iVanE Is Nothing Then
			NucleusApp.DBConn.RunSqlCmd("INSERT INTO Series (SerieName, Counter) Values('" & NaploKey & "',0)")
		End If
		Dim n As Integer = NucleusApp.DBConn.GetNewSerieNum(NaploKey)

		If n > 0 Then
			Return String.Format("{0}{1}{2}{3}", IIf(NucleusApp.AppConfig.VolNr.Length = 1, NucleusApp.AppConfig.VolNr, "0"), Right(NaploKey, 4),
			NucleusApp.AppConfig.Workplacecode, Right("00" & n, 3))
		Else
			Return Nothing
		End If

	End Function

	Private Function NewNaploSorszam() As String
		' Uses today's date as the series name, so the counter starts again each day.
		Dim NaploKey As String = Today.ToString("yyyyMMdd")
		Return NewNaploSorszam(NaploKey)
	End Function

	''' <summary>
	''' Returns the RecordKey of the patient's EUCard Data row, whatever RunScalarQry gives when
	''' there is none.
	''' </summary>
	Private Function GetEUCardNr(ByVal Root As Long) As String

		Dim s As String = NucleusApp.DBConn.RunScalarQry("SELECT RecordKey FROM Data WHERE RecordType='EUCard' AND Root=" & Root)
		Return s

	End Function

	Private Sub UjGyszer(tPanel As nedFormPanel, ByVal RCPType As String)
		Dim tNF As nedForm = CType(tPanel.FindForm(), nedForm)
		Dim TervDat As String = tNF.GetControlValue("BETEGFORGNAPLO", "NAPLOSORSZAM")

		' A NAPLOSORSZAM starting with "_" marks an unsaved sheet, so prescribing is refused until
		' the sheet is saved.
		If Mid(TervDat, 1, 1) = "_" Then
			MsgBox("A gyógyszerek felírása előtt a vizsgálati lapot el kell menteni!", MsgBoxStyle.Exclamation, "Gyógyszerek felírása")
			Exit Sub
		End If

		Dim Beteg As Person = Person.GetPerson(tNF.RecID, True)

		Dim tVL As New telroZo.Nucleus.nedRecept.nedRecept(0, tNF.RecID, tNF.RecID, Nothing, Nothing,
		 Today.ToString("yyyyMMdd"), TervDat, NucleusApp.PuphaDBDate)
		tVL.RCPT_TYPE = RCPType

		tVL.SetHeader(Beteg, "1")
		Dim ReceptForm As New nedReceptForm("Új gyógyszer felírása",
		  NucleusApp.GUI.DPIScale, True, tVL, CType(tPanel.FindForm(), nedForm), False)

		ReceptForm.PopulateData()
		' The handlers are attached before ShowRecept and removed right after it returns, so Save
		' and BNO F2 only react while ShowRecept runs.
		AddHandler ReceptForm.GYSZ_FKeyPressed, AddressOf nedReceptForm.FKeyHandler
		AddHandler ReceptForm.BNO_F2Pressed, AddressOf Recept_BNO_F2
		AddHandler ReceptForm.Save, AddressOf SaveRecept
		ReceptForm.ShowRecept()
		' Detaches the shared drug search form from this recipe form before the recipe form is
		' disposed.
		If NucleusApp.AppForms.GyogyszerKereso IsNot Nothing Then
			CType(NucleusApp.AppForms.GyogyszerKereso, GyogyszerKereso).B_Receptre.Visible = False
			CType(NucleusApp.AppForms.GyogyszerKereso, GyogyszerKereso).TargetTB = Nothing
		End If

		RemoveHandler ReceptForm.GYSZ_FKeyPressed, AddressOf nedReceptForm.FKeyHandler
		RemoveHandler ReceptForm.BNO_F2Pressed, AddressOf Recept_BNO_F2
		RemoveHandler ReceptForm.Save, AddressOf SaveRecept
		ReceptForm.Dispose()

	End Sub

	Private Sub SaveRecept(ByVal sender As Object, ByVal e As EventArgs)

		Dim Form As nedReceptForm = CType(CType(sender, Control).FindForm(), nedReceptForm)
		Dim NewXML As String, n As String

		' A magistral item with no GYSECDE may be stored as a template first; a non-empty returned
		' name replaces MAGISZT_NEV so the saved XML carries it.
		If Form.Recept.TTT = nedRecept.MagisztralisTTT AndAlso Form.Recept.GYSECDE Is Nothing Then
			Dim s = SaveMagisztr(Form.Recept.MAGISZT_NEV, Form.Recept.MAGISTR)
			If s <> "" Then Form.Recept.MAGISZT_NEV = s
		End If

		' An existing record is rewritten only when its XML changed, and the message appears only
		' when the update reports affected rows.
		If Form.Recept.RecordID > 0 Then
			NewXML = Form.Recept.CreateXML

			If Form.Recept.DataXML <> NewXML AndAlso NucleusApp.DBConn.RunSqlUpdtRecord(Form.Recept.RecordID,
												  "Recept", "1", Form.Recept.CreateKey, Form.Recept.RecordRoot,
												  Form.Recept.RecordParent, NewXML) > 0 Then _
				MsgBox("A recept megváltozott tartalma elmentésre került.", MsgBoxStyle.Information + MsgBoxStyle.OkOnly,
					   "Gyógyszer felírás")

		Else
			' A new prescription gets a Data row first; its ID becomes RecordID and is then
			' written into Receptek.
			Form.Recept.DataXML = Form.Recept.CreateXML
			Dim a As Integer = NucleusApp.DBConn.RunSqlAddRecord("Recept", "1", Form.Recept.CreateKey, Form.Recept.RecordRoot,
																 Form.Recept.RecordParent, Form.Recept.DataXML)
			Form.Recept.RecordID = a

			If a > 0 Then
				' RCPT_TYPE "A" maps to 0 and every other type to 1.
				Dim FromID As Integer = IIf(Form.Recept.RCPT_TYPE = "A", 0, 1)

				If NucleusApp.DBConn.RunSqlCmd("INSERT INTO Receptek (RecordID, Root, Parent, Type, Status, FromID) Values (" & a & "," & _
											   Form.Recept.RecordRoot & "," & Form.Recept.RecordParent & ",'" & Form.Recept.RCPT_TYPE & "'," & FromID & "," & Form.Recept.RecordParent & ")") _
					Then MsgBox("A recept tartalma elmentésre került.", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "Gyógyszer felírás")
			End If
		End If

		' The extra XML is stored under the RecordID just set, so it must follow the insert or
		' update.
		If (Form.Recept.EXML IsNot Nothing) Then
			Form.Recept.SaveEXml(Form.Recept.RecordID)
		End If

		Dim aVlDt As Date

		' An eight-character JAVERV is split 4-2-2 with dots, then parsed. Any other non-empty
		' length, or an unparsable value, leaves the existing calendar event untouched. Only an
		' empty JAVERV deletes it.
		If Form.Recept.JAVERV <> "" AndAlso Form.Recept.JAVERV.Length = 8 Then
			If DateTime.TryParse(Form.Recept.JAVERV.Substring(0, 4) & "." & Form.Recept.JAVERV.Substring(4, 2) & "." &
								  Form.Recept.JAVERV.Substring(6, 2), aVlDt) Then
				' The event text is the patient's SzemAdatok RecordKey followed by the fixed
				' suffix and the drug name.
				n = NucleusApp.DBConn.RunScalarQry(
						"SELECT RecordKey From Data WHERE RecordType='SzemAdatok' AND Root=" & Form.Recept.RecordRoot) &
					", gyógysz. javaslat lejár: " & Form.Recept.GYOGYSZER_NEV
				AddOrUpdateCalendarEvent(aVlDt, n, "G", Form.Recept.RecordID, Form.Recept.RecordRoot, 0, False, True)
			End If
		Else
			DelCalendarEventBySrc("G", Form.Recept.RecordID)
		End If

		' When the calling form has a GYOGYSZERELES panel, its sheet's acute drug list is
		' refreshed to show the saved prescription.
		Dim GY = Form.Caller.FindPanel("GYOGYSZERELES")
		If GY IsNot Nothing Then
			Dim VL = CType(CType(GY, Control).FindForm(), nedForm)
			UpdateAkutGyogyszerList(CType(VL.Content, VizsgalatiLap))
		End If
	End Sub

	''' <summary>
	''' Returns the template name when the user saves one, otherwise an empty string. The stored RTF
	''' is compared with the current one, so an unchanged template asks nothing.
	''' </summary>
	Private Function SaveMagisztr(ByVal Nev As String, ByVal Rtf As String) As String

		Dim s As String, n As String = ""

		s = CStr(NucleusApp.DBConn.RunScalarQry("SELECT Value FROM Lists WHERE Name='Magisztrális' AND Code = '" & Replace(Nev, "'", "''") & "'"))
		If s Is Nothing Or s <> Rtf Then
			If MsgBox("Elmenti a magisztrális készítményt a sablonok közé?", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
				n = New TextBoxDlg().ShowDialog("Magisztrális készítmény neve", "Kérem adja meg a készítmény rövid nevét," & vbCrLf &
										"amivel a sablonok között megtalálható lesz:", "CCCCCCCCCCCCCCCCCCCCCCCCC", Nev)
				If n <> "" Then
					' Keeping the same name for an existing template updates its Value. A new
					' name, or no existing template, inserts a new CodedItem row.
					If Nev = n And Not s Is Nothing Then
						NucleusApp.DBConn.RunSqlCmd("UPDATE Lists SET Value = '" & Rtf.Replace("'", "''") & "' WHERE Name='Magisztrális' AND Code = '" & Replace(Nev, "'", "''") & "'")
					Else
						NucleusApp.DBConn.RunSqlCmd("INSERT INTO Lists (Name, ListType, Code, Value) " &
													"Values ('Magisztrális','CodedItem','" & Replace(n, "'", "''") & "','" & Rtf.Replace("'", "''") & "')")
					End If
				End If
			End If
		End If

		Return n

	End Function

	''' <summary>
	''' Shows the ReceptBNOOpciok list at the sender control. An empty or missing list shows
	''' nothing.
	''' </summary>
	Private Sub Recept_BNO_F2(sender As Object, e As KeyEventArgs)

		Dim Lst As List(Of String) = NucleusApp.DBConn.RunSqlToList("SELECT Code FROM Lists WHERE Name='ReceptBNOOpciok' ORDER BY Code")

		If Lst IsNot Nothing AndAlso Lst.Count > 0 Then
			Dim Callback As EventHandler = AddressOf NucleusApp.F2PopupCallback
			NucleusApplication.ShowPopup(nedPopup.ListMode.None, Lst, CType(sender, Control), nedPopup.SelectionAction.InsertToCursor, Callback)
			Lst.Clear()
		End If

	End Sub

#End Region

#Region "Diagnozisok"

	''' <summary>
	''' Formats every DIAGNOZIS item of the patient's Diagnozis record as "BNO - BNO_NEV".
	''' </summary>
	Private Function GetAktualisDiagList(ByVal RecID As Long) As List(Of String)

		Return GetXMLAllListItemsFormatted(NucleusApp.DBConn.GetDataXML("RecordType='Diagnozis' and Root = " & RecID),
										   "DIAGNOZIS", "{0} - {1}", New String() {"BNO", "BNO_NEV"})

	End Function

	Private Function GetAktualisFirstDiag(ByVal RecID As Long) As String

		Return GetXMLListFirstItemFormatted(NucleusApp.DBConn.GetDataXML("RecordType='Diagnozis' and Root = " & RecID),
											"DIAGNOZIS", "{0} - {1}", New String() {"BNO", "BNO_NEV"})

	End Function

	''' <summary>
	''' Returns only the BNO code of the first DIAGNOZIS item.
	''' </summary>
	Private Function GetAktualisFirstBNO(ByVal RecID As Long) As String

		Return GetXMLListFirstItemFormatted(NucleusApp.DBConn.GetDataXML("RecordType='Diagnozis' and Root = " & RecID),
											"DIAGNOZIS", "{0}", New String() {"BNO"})

	End Function

#End Region

	''' <summary>
	''' The first subitem of the selected row holds the Dokumentumok ID, so a row must be selected.
	''' Both linked Data rows are deleted before the document itself and the list row.
	''' </summary>
	Private Sub DeleteTovKuldes(ByVal NLV As nedListView)

		If MsgBox("Biztos, hogy törölni akarja a beutalót?", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then

			Dim L As Long = CLng(NLV.SelectedItems(0).SubItems(0).Text)
			Dim n As Integer = CInt(NucleusApp.DBConn.RunScalarQry(String.Format("SELECT ReportRecordID FROM Dokumentumok WHERE ID={0}", L)))
			Dim o As Integer = CInt(NucleusApp.DBConn.RunScalarQry(String.Format("SELECT FormDataRecID FROM Dokumentumok WHERE ID={0}", L)))

			NucleusApp.DBConn.RunSqlCmd(String.Format("DELETE FROM [Data] WHERE ID in ({0},{1})", n, o))
			Document.Delete(L)
			NLV.Items.Remove(NLV.SelectedItems(0))

		End If

	End Sub

#Region "Kódcsere ellenörzése"

	Private Sub ProcessTextBoxBNO(ByVal Panel As nedFormPanel, ByVal Ctl As nedTextInput, ByVal Verify As Boolean)

		Dim s As String = Ctl.Text
		Dim n As String = Nothing

		' A value pasted from a popup has the form "ABCDE - Name": the first five characters stay
		' in the box and text from position 9 goes to BNO_NEV.
		If Mid(s, 6, 3) = " - " Then
			Ctl.Text = Mid(s, 1, 5)
			Panel.SetControlValue("BNO_NEV", Mid(s, 9))
			Exit Sub
		End If

		' A four-character code is padded with "0" to the five-character form used in the BNO
		' table.
		If s.Length = 4 Then s = s & "0"

		If Verify Or Len(s) > 4 Then

			' Only five-character codes are looked up; any other length leaves n as Nothing and is
			' reported as invalid.
			If Len(s) = 5 Then _
				n = NucleusApp.DBConn.RunScalarQry("SELECT NEV FROM BNO WHERE BNO='" & Replace(s, "'", "''") & "'")

			If Not n Is Nothing Then
				' When the user typed four characters, the padded code is written back in upper
				' case with the added "0" selected, so the next keystroke replaces it.
				If Ctl.Text.Length = 4 Then
					Ctl.Text = s.ToUpper
					Ctl.SelectionStart = 4
					Ctl.SelectionLength = 1
				End If
				Panel.SetControlValue("BNO_NEV", n)
			Else

				MsgBox("A beírt BNO szám hibás!", MsgBoxStyle.Exclamation, "BNO hiba")
				Ctl.Text = ""
				Panel.SetControlValue("BNO_NEV", "")

			End If
		End If

	End Sub

	Private Sub ProcessTextBoxINT(ByVal Panel As nedFormPanel, ByVal Verify As Boolean)

		Dim s As String = Panel.GetControlValue("KGY_KOD")
		Dim n As String = Nothing

		' A popup value has a nine-character code, " - " at positions 10 to 12, and the name from
		' position 13.
		If Mid(s, 10, 3) = " - " Then
			Panel.SetControlValue("KGY_KOD", Mid(s, 1, 9))
			Panel.SetControlValue("KGY_NEV", Mid(s, 13))
			Exit Sub
		End If


		If Verify Or Len(s) > 8 Then

			' Only nine-character codes are looked up; the name shown is INTEZMENY and KGY_NEV
			' joined by a comma and two spaces.
			If Len(s) = 9 Then _
				n = NucleusApp.DBConn.RunScalarQry("SELECT INTEZMENY + ',  ' + KGY_NEV FROM INTEZMENYEK WHERE KGY_KOD='" & Replace(s, "'", "''") & "'")

			If Not n Is Nothing Then
				Panel.SetControlValue("KGY_NEV", n)
			Else

				MsgBox("A beírt intézmény kód hibás!", MsgBoxStyle.Exclamation, "Intézmény kód hiba")
				Panel.SetControlValue("KGY_KOD", "")
				Panel.SetControlValue("KGY_NEV", "")

			End If
		End If

	End Sub


#End Region

End Class
