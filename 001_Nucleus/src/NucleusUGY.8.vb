' Supports a clinical record form: it checks and completes diagnosis and reason codes typed into
' list view rows, builds report text, prints an ambulatory sheet and charts one measurement's
' history. Code lookups and record reads all go through scalar, list or table queries on
' NucleusApp.DBConn, and their results are written straight back into the list view columns or
' document cells. The printing and charting code reads form panels and controls by fixed names, so
' those names must match the form layout. Text results are built as plain strings or rendered with
' RtfWriter.
Imports DevComponents.DotNetBar
Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.Common.DataModel.Base
Imports telroZo.Nucleus.Common.DataModel.Kartonok
Imports telroZo.Nucleus.EESZT
Imports telroZo.Nucleus.nedRecept
Imports System.IO

Partial Public Class NucleusUGY

#Region "Application handlers"

	''' <summary>
	''' Handles the end of a cell edit, keyed on the editor's name. A "BNO" editor accepts three
	''' input shapes: pipe-separated helper rows, one pasted "CCCCC - name" row, or a typed code.
	''' Rows are split by fixed position: the code is characters 0 to 4 and the name starts at index
	''' 8, so "X1234 - Name" gives "X1234" and "Name". Setting e.Cancel rejects the edit.
	''' </summary>
	Private Sub ProcessListViewBNO(NLV As nedListView, e As nedEventArgs)
		Dim tControl As Controls.nedTextInput = NLV.EditBox
		If tControl.Name.StartsWith("BNO") Then
			'BNO diagnozis kodolasi segito
			Dim ELLOK As String = Nothing
			' The care reason is filled in only for the DIAGNOZIS list view. It comes from the
			' BETEGFORGNAPLO panel's combo, with "7" looked up as "0". ELLOK stays Nothing when no
			' LISTS row matches, and then the ELL_OK column is left untouched.
			If NLV.Name = "DIAGNOZIS" Then
				ELLOK = CType(NLV.FindForm, nedForm).FindPanel("BETEGFORGNAPLO").GetComboValue("ELL_OK")
				If ELLOK = "7" Then ELLOK = "0"
				ELLOK = NucleusApp.DBConn.RunScalarQry("SELECT Code + ' - ' + Value FROM LISTS WHERE Name='ELL_OK' AND Code='" & If(ELLOK, "").Replace("'", "''") & "'")
			End If
			' The first helper row overwrites the row being edited, and the editor shows the part
			' that matches its own column. Each later row becomes a new item inserted after the
			' selected row.
			If tControl.Text.Contains("|") Then
				Dim FirstRow As Boolean = True
				For Each Row As String In tControl.Text.Split("|"c)
					If FirstRow Then
						NLV.SetColumnText("BNO", Row.Substring(0, 5))
						NLV.SetColumnText("BNO_NEV", Row.Substring(8))
						NLV.SetColumnText("ELL_OK", ELLOK)
						If tControl.Name = "BNO" Then tControl.Text = Row.Substring(0, 5) Else tControl.Text = Row.Substring(8)
						FirstRow = False
					Else
						If NLV.Name = "APDIAG" Then
							' APDIAG items have two columns, name then code. Other list views use
							' four: an empty first column, name, code and the care reason.
							NLV.Items.Insert(NLV.SelectedIndices(0) + 1, New ListViewItem(New String() {Row.Substring(8), Row.Substring(0, 5)}))
						Else
							NLV.Items.Insert(NLV.SelectedIndices(0) + 1, New ListViewItem(New String() {"", Row.Substring(8), Row.Substring(0, 5), ELLOK}))
						End If
					End If
				Next
			Else
				If tControl.Name = "BNO" Then
					' Mid is 1-based, so Mid(text, 6, 3) is the same span as Substring(5, 3), the
					' " - " separator of a pasted row.
					If Mid(tControl.Text, 6, 3) = " - " Then
						'Beillesztette a kódolásisegítő listából a sort
						NLV.SetColumnText("BNO_NEV", Mid(tControl.Text, 9))
						tControl.Text = Mid(tControl.Text, 1, 5)
						If Not ELLOK Is Nothing Then
							If NLV.GetColumnText("ELL_OK") = "" Then NLV.SetColumnText("ELL_OK", ELLOK)
						End If
					Else
						tControl.Text = tControl.Text.ToUpper
						' A four-character code gets a trailing "0", so "A123" becomes "A1230" and
						' passes the length check below.
						If Len(tControl.Text) = 4 Then tControl.Text &= "0" 'Ha csak 4 karaktert írt be, kiegészítjük az elsőre pont nélküliekhez
						' Only a five-character code is looked up. If the BNO table has no name
						' for it, the code and name columns are cleared and the edit is cancelled.
						If Len(tControl.Text) = 5 Then
							NLV.SetColumnText("BNO", tControl.Text)
							Dim BNO_NEV As String = NucleusApp.DBConn.RunScalarQry(String.Format("SELECT NEV FROM BNO WHERE BNO='{0}'", tControl.Text.Replace("'", "''")))
							If Not BNO_NEV Is Nothing Then
								'Vegyük ki a BNO leíró szövegét is
								NLV.SetColumnText("BNO_NEV", BNO_NEV)
								If Not ELLOK Is Nothing Then
									If NLV.GetColumnText("ELL_OK") = "" Then NLV.SetColumnText("ELL_OK", ELLOK)
								End If
							Else
								'Hiba, mert a megadott BNO nem létezik
								MsgBox("A beírt BNO szám nem létezik!", MsgBoxStyle.Exclamation, "BNO hiba")
								NLV.SetColumnText("BNO", "")
								NLV.SetColumnText("BNO_NEV", "")
								e.Cancel = True
							End If
						Else
							'Hiba, mert a megadott BNO formailag hibás
							If tControl.Text <> "" Then MsgBox("A beírt BNO szám hibás!", MsgBoxStyle.Exclamation, "BNO hiba")
							NLV.SetColumnText("BNO", "")
							NLV.SetColumnText("BNO_NEV", "")
							e.Cancel = True
							Exit Sub
						End If
					End If
				ElseIf tControl.Name = "BNO_NEV" And Mid(tControl.Text, 6, 3) = " - " Then
					'Beillesztette a kódolásisegítő listából a sort
					NLV.SetColumnText("BNO", Mid(tControl.Text, 1, 5))
					tControl.Text = Mid(tControl.Text, 9)
					If Not ELLOK Is Nothing Then
						If NLV.GetColumnText("ELL_OK") = "" Then NLV.SetColumnText("ELL_OK", ELLOK)
					End If
				End If
			End If
		Else
			' Text that already has " - " at positions 2 to 4 counts as a finished "code - value"
			' entry and is skipped. Anything else is treated as a bare code and replaced by its
			' "code - value" from LISTS, or cleared if it is unknown.
			If tControl.Name = "GOND_KEZD_OKA" And Not Mid(tControl.Text, 2, 3) = " - " Then
				Dim GKO As String = NucleusApp.DBConn.RunScalarQry(String.Format("SELECT Code+' - '+Value FROM LISTS WHERE Name='GOND_KEZD_OKA' AND Code='{0}'", tControl.Text.Replace("'", "''")))
				If Not GKO Is Nothing Then
					NLV.SetColumnText("GOND_KEZD_OKA", GKO)
				Else
					MsgBox("A beírt gondozási ok kód nem létezik!", MsgBoxStyle.Exclamation, "Gondozás kezdete ok kód hiba")
					NLV.SetColumnText("GOND_KEZD_OKA", "")
				End If
			ElseIf tControl.Name = "ELL_OK" And Not Mid(tControl.Text, 2, 3) = " - " Then
				' ELLOK starts as "" so that code "7" skips the lookup and falls into the "not
				' usable here" branch. A failed lookup gives Nothing, which is reported as a
				' nonexistent code.
				Dim ELLOK As String = ""
				If tControl.Text <> "7" Then ELLOK = NucleusApp.DBConn.RunScalarQry("SELECT Code + ' - ' + Value FROM LISTS WHERE Name='ELL_OK' AND Code='" & tControl.Text.Replace("'", "''") & "'")
				If Not ELLOK Is Nothing Then
					If ELLOK = "" Then
						MsgBox("A beírt ellátási ok kód itt nem használható!", MsgBoxStyle.Exclamation, "Ellátási ok kód hiba")
						NLV.SetColumnText("ELL_OK", "")
					Else
						NLV.SetColumnText("ELL_OK", ELLOK)
					End If
				Else
					MsgBox("A beírt ellátási ok kód nem létezik!", MsgBoxStyle.Exclamation, "Ellátási ok kód hiba")
					NLV.SetColumnText("ELL_OK", "")
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' Returns the Makro record keys whose Version has every bit of Type set. With Type "6",
	''' Version 7 matches (7 And 6 = 6) but Version 4 does not (4 And 6 = 4). Type is inserted as
	''' SQL text, so it must be a numeric expression.
	''' </summary>
	Private Function CreateMakroList(Type As String) As List(Of String)
		Return NucleusApp.DBConn.RunSqlToList("SELECT RecordKey FROM Data WHERE RecordType='Makro' AND Version & " & Type & " = " & Type & " ORDER BY RecordKey")
	End Function

	Private Sub ShowEUCard(tPanel As nedFormPanel, tButton As Control)
		Dim RID As Long = tPanel.RecordRoot
		Dim tmpdiag As Long = 0
		' Without a saved root record (RID 0), tmpdiag stays 0 and the dialog opens for a new
		' EUCard entry. Otherwise the ID of the EUCard child record is looked up and passed in.
		If RID > 0 Then tmpdiag = NucleusApp.DBConn.RunScalarQry("SELECT ID FROM Data WHERE Root=" & RID & " AND RecordType='EUCard'")
		Dim frmEUCard As EUCard
		If tmpdiag > 0 Then
			frmEUCard = New EUCard(tButton, RID, tmpdiag)
		Else
			'Uj rogzitese
			frmEUCard = New EUCard(tButton, RID, 0)
		End If
		' The dialog is modal, so Dispose runs only after the user closes it.
		frmEUCard.ShowDialog()
		frmEUCard.Dispose()
	End Sub

	''' <summary>
	''' Renders four bold-headed sections: complaints, examinations, medical opinion and therapy.
	''' The current diagnosis list and the prescribed drug list come before the opinion and therapy
	''' text only when they are not empty. The drug list is written one point smaller than FontSize.
	''' </summary>
	Private Function GetVizsgLapRtf(RootID As Long, RecID As Long, FontName As String, FontSize As Integer) As String
		Dim tDoc As New RtfWriter.RtfDocument(RtfWriter.PaperSize.A4, RtfWriter.PaperOrientation.Portrait, RtfWriter.Lcid.HUHU, FontName, FontSize)
		Dim tPar As RtfWriter.RtfParagraph
		Dim tFont As RtfWriter.FontDescriptor
		Dim sString As String
		tPar = tDoc.addParagraph()
		tFont = tDoc.createFont(FontName)

		tPar.AddText("Panaszok:" & vbCrLf, tFont, FontSize, RtfWriter.FontStyleFlag.Bold)
		tPar.AddText(GetPanaszok(RecID, False))
		tPar.AddText(vbCrLf & vbCrLf)
		tPar.AddText("Vizsgálatok:" & vbCrLf, tFont, FontSize, RtfWriter.FontStyleFlag.Bold)
		tPar.AddText(VizsgalatiLap.GetVizsgalatokFormatted(RecID, False))
		tPar.AddText(vbCrLf & vbCrLf)
		tPar.AddText("Orvosi vélemény:" & vbCrLf, tFont, FontSize, RtfWriter.FontStyleFlag.Bold)
		sString = FormatDiagList(GetAktualisDiagList(RecID), False)
		If Not String.IsNullOrEmpty(sString) Then
			tPar.AddText(sString)
			tPar.AddText(vbCrLf)
		End If
		tPar.AddText(GetOrvosiVelemeny(RecID, False))
		tPar.AddText(vbCrLf & vbCrLf)
		tPar.AddText("Terápia:" & vbCrLf, tFont, FontSize, RtfWriter.FontStyleFlag.Bold)
		sString = Gyogyszereles.FormatAktGyszerList(VizsgalatiLap.FelirtGyogyszerList(RecID), False)
		If Not String.IsNullOrEmpty(sString) Then
			tPar.AddText(sString, tFont, FontSize - 1)
			tPar.AddText(vbCrLf)
		End If
		tPar.AddText(VizsgalatiLap.GetTerapia(RecID, False))
		tPar.AddText(vbCrLf & vbCrLf)

		Return tDoc.render()
	End Function

	''' <summary>
	''' Nothing is shown if the RTF viewer failed to load or the person record is missing, and the
	''' viewer is disposed. Otherwise it is registered with FormMgr and shown before the embedded
	''' AMBLAP1.rtf template is loaded and its cells are filled.
	''' </summary>
	Private Sub PrintVizsgLap(tForm As nedForm)

		Dim aScale As Single = NucleusApp.GUI.DPIScale
		Dim PrintPreview As Boolean = False
		Dim UseDefaultFont As Boolean = True

		Dim tRTF As New RTFDocument(aScale, PrintPreview, UseDefaultFont, AddressOf CallBack)

		Dim tPerson As Person = Person.GetPerson(tForm.RecID, True)
		If Not tRTF.Loaded OrElse tPerson Is Nothing Then
			tRTF.Dispose()
			Exit Sub
		Else
			NucleusApp.FormMgr.Add(tRTF)
			tRTF.DocName = "AmbLap"
			tRTF.LogoFile = NucleusApp.AppConfig.Logo
			tRTF.ParentID = tForm.RecID
			tRTF.RootID = tForm.ExtraID
			tRTF.Show()
			tRTF.HideSaveButton = True

			tRTF.LoadTemplate(New StreamReader(System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("Nucleus.AMBLAP1.rtf")), False)

			tRTF.ShowLogo()

			tRTF.AddCellText(1, 1, 1, "Ambuláns lap")

			tRTF.AddCellText(2, 1, 2, tPerson.Nev)
			tRTF.AddCellText(2, 1, 4, NucleusApp.SzolgaltatoAdatok.Azonosito)
			tRTF.AddCellText(2, 2, 2, tPerson.SzulIdo)
			tRTF.AddCellText(2, 2, 4, OrvosAdatok.PecsetSzam)
			tRTF.AddCellText(2, 3, 2, tPerson.AnyjaNeve)

			tRTF.AddCellText(3, 1, 2, tPerson.Lakcim.Replace(vbCrLf, " "))
			tRTF.AddCellText(4, 1, 2, TAJ.ToTaj11(tPerson.TAJ))
			tRTF.AddCellText(4, 1, 4, tForm.GetControlValue("BETEGFORGNAPLO", "NAPLOSORSZAM"))

			' Takes the last 16 characters of the form's caption.
			tRTF.AddCellText(6, 1, 2, Microsoft.VisualBasic.Right(tForm.Text, 16))
			tRTF.AddCellText(7, 3, 1, tForm.GetControlValue("PANASZOK", "PANASZOK"))
			Dim tmpStr As String = ""

			' Non-empty vital signs are joined with four spaces, followed by a line break before
			' the free examination text. If only the pulse is filled, the result is "Pulzus: x
			' " plus a line break and then the text.
			If Not CType(tForm.FindPanel("VIZSGALATOK").GetControl("VERNYOMAS", False), Controls.nedTextInput).IsEmpty Then tmpStr &= "Vérnyomás: " & tForm.GetControlValue("VIZSGALATOK", "VERNYOMAS")
			If tmpStr <> "" Then tmpStr &= "    "
			If Not CType(tForm.FindPanel("VIZSGALATOK").GetControl("PULZUS", False), Controls.nedTextInput).IsEmpty Then tmpStr &= "Pulzus: " & tForm.GetControlValue("VIZSGALATOK", "PULZUS")
			If tmpStr <> "" Then tmpStr &= "    "
			If Not CType(tForm.FindPanel("VIZSGALATOK").GetControl("LAZ", False), Controls.nedTextInput).IsEmpty Then tmpStr &= "Láz: " & tForm.GetControlValue("VIZSGALATOK", "LAZ")
			If tmpStr <> "" Then tmpStr &= vbCrLf
			tmpStr &= tForm.GetControlValue("VIZSGALATOK", "VIZSGALATOK")
			tRTF.AddCellText(7, 5, 1, tmpStr)

			' The DIAGNOZIS columns are blank, name, code and reason, so "{2} - {1}" prints each
			' row as code then name.
			tmpStr = tForm.FindPanel("ORVOSIVELEMENY").GetListViewContentFormatted("DIAGNOZIS", "{2} - {1}", vbCrLf)
			If tmpStr <> "" Then tmpStr &= vbCrLf
			tmpStr &= tForm.GetControlValue("ORVOSIVELEMENY", "ORVOSIVELEMENY")
			tRTF.AddCellText(7, 7, 1, tmpStr)

			tmpStr = FormatFelirtGyszerList(VizsgalatiLap.FelirtGyogyszerList(tForm.RecID), False)
			If tmpStr <> "" Then tmpStr &= vbCrLf
			tmpStr &= tForm.GetControlValue("TERAPIAK", "TERAPIAK")
			tRTF.AddCellText(7, 9, 1, tmpStr)

			tRTF.AddCellText(7, 14, 1, NucleusApp.SzolgaltatoAdatok.Telepules & ", " & Date.Today.ToString("yyyy.MM.dd"))

			Dim Evsz As Integer

			' The first four characters of the birth date are read as a year. If it is later than
			' the current year minus 14 (a patient 13 or younger this year), a parent or guardian
			' signature line is added.
			If Integer.TryParse(tPerson.SzulIdo.Substring(0, 4), Evsz) Then If Evsz > Today.Year - 14 Then tRTF.AddCellText(8, 2, 1, "szülő vagy gondviselő aláírása")

			tRTF.AddCellText(8, 2, 3, OrvosAdatok.Nev & " (" & OrvosAdatok.PecsetSzam & ")")
		End If

	End Sub

	''' <summary>
	''' Writes each row as "column0 /column2/: column1", as plain text or as one RTF paragraph under
	''' a bold heading. A Nothing table gives "" or an RTF document with no paragraph. The passed
	''' table is cleared and disposed, so the caller must not use it afterwards.
	''' </summary>
	Private Function FormatFelirtGyszerList(DTS As DataTable, ReturnAsRtf As Boolean) As String
		Dim tDoc As RtfWriter.RtfDocument
		Dim tPar As RtfWriter.RtfParagraph
		Dim tFont As RtfWriter.FontDescriptor

		If ReturnAsRtf Then
			tDoc = New RtfWriter.RtfDocument(RtfWriter.PaperSize.A4, RtfWriter.PaperOrientation.Portrait, RtfWriter.Lcid.HUHU, NucleusApp.GUI.RTFDocDefaultFont.FontFamily.Name, NucleusApp.GUI.RTFDocDefaultFont.Size)
			If Not DTS Is Nothing Then
				tPar = tDoc.addParagraph()
				tFont = tDoc.createFont(NucleusApp.GUI.RTFDocDefaultFont.FontFamily.Name)
				tPar.AddText("Felírt gyógyszerek:" & vbCrLf, tFont, NucleusApp.GUI.RTFDocDefaultFont.Size, RtfWriter.FontStyleFlag.Bold)
				For Each tRow As DataRow In DTS.Rows
					tPar.AddText(DirectCast(tRow.Item(0), String) & " /" & DirectCast(tRow.Item(2), String) & "/: " & DirectCast(tRow.Item(1), String) & vbCrLf)
				Next
				DTS.Clear()
				DTS.Dispose()
			End If
			Return tDoc.render
		Else
			Dim Result As String = ""
			If Not DTS Is Nothing Then
				For Each tRow As DataRow In DTS.Rows
					Result &= DirectCast(tRow.Item(0), String) & " /" & DirectCast(tRow.Item(2), String) & "/: " & DirectCast(tRow.Item(1), String) & vbCrLf
				Next
				DTS.Clear()
				DTS.Dispose()
			End If
			Return Result
		End If
	End Function

	Private Sub ShowChart(Root As Long, tPanel As nedFormPanel, Target As Control)
		Dim RecType As String = tPanel.RecordType
		Dim RecID As Long = tPanel.RecordID
		Dim ControlName As String = Target.Name
		Dim SQL As String

		Dim DTS As DataTable
		Dim UseAlapstatusX2 As Boolean = False

		' Baseline panels chart every Alapstat child of Root, dated by the ALAPSTATUS_IDO
		' attribute. All other panels chart the child records of the examination sheets whose
		' EXTRAID is Root, dated by their creation time.
		If Left(tPanel.PanelXMLName, 11) = "Alapstatusz" AndAlso "USZ,HO1,HO6,HO1,EV1,EV2,_GY".Contains(Mid(tPanel.PanelXMLName, 12, 3)) Then
			SQL = "SELECT XML FROM Data WHERE Root=" & Root & " AND RecordType = 'Alapstat' ORDER BY RecordKey"
			UseAlapstatusX2 = True
		Else
			' On the examination-sheet path, a baseline panel reads the examination records
			' instead.
			If RecType = "Alapstat" Then RecType = "Vizsgalat"
			SQL = "SELECT D1.XML, D1.Created FROM Kartonok K INNER JOIN Data D1 ON K.RecordID=D1.Root AND D1.RecordType='" & RecType & "' WHERE K.EXTRAID=" & Root & " AND K.Type = 'VizsgalatiLap' ORDER BY D1.Created"
		End If

		DTS = NucleusApp.DBConn.RunSqlToTable(SQL)

		If Not DTS Is Nothing Then
			Dim LineTitle As String
			Dim LableX As String
			Dim LableY As String

			' Each array has one slot per record. Ertek column 0 holds the plotted value, and
			' column 1 is used only for the second blood pressure line. Records without a value
			' keep 0.
			Dim Datuma(DTS.Rows.Count - 1) As String
			Dim Ertek(DTS.Rows.Count - 1, 1) As Double

			Dim ValueStr As String

			' Picks the chart title and Y-axis unit from the clicked control. Unknown controls get
			' empty labels but are still charted.
			Select Case Target.Name
				Case "THOSSZ"
					LineTitle = "Testhossz változása"
					LableY = "cm"
				Case "TSULY"
					LineTitle = "Testsúly változása"
					LableY = "g"
				Case "MAGASSAG"
					LineTitle = "Magasság változása"
					LableY = "cm"
				Case "TESTSULY"
					LineTitle = "Testsúly változása"
					LableY = "kg"
				Case "BMI"
					LineTitle = "Testtömegindex változása"
					LableY = "BMI"
				Case "PULZUS"
					LineTitle = "Nyugalmi pulzusszám alakulása"
					LableY = " / min"
				Case "VERNYOMAS"
					LineTitle = "Nyugalmi vérnyomás alakulása"
					LableY = "Hgmm"
				Case Else
					LineTitle = ""
					LableY = ""
			End Select

			For CNT As Integer = 0 To DTS.Rows.Count - 1
				If UseAlapstatusX2 Then
					Datuma(CNT) = XmlFunctions.GetXMLAttribute(DTS.Rows(CNT).Item("XML"), "ALAPSTATUS_IDO")
				Else
					Datuma(CNT) = Format(DTS.Rows(CNT).Item("Created"), "yyyy.MM.dd")
				End If
				ValueStr = XmlFunctions.GetXMLAttribute(DTS.Rows(CNT).Item("XML"), ControlName)
				If Not String.IsNullOrEmpty(ValueStr) Then
					' A value kept without its unit (as the on-call sheet stores it) keeps all its characters.
					If Not IsNumeric(Right(ValueStr, 1)) Then
					' Drops a fixed-length unit suffix per control: 2 characters for TSULY, 3 for
					' lengths and kg weight, 4 for pulse and blood pressure. So "172 cm" becomes
					' "172".
					Select Case Target.Name
						Case "TSULY"
							ValueStr = ValueStr.Substring(0, ValueStr.Length - 2)
						Case "THOSSZ", "MAGASSAG", "TESTSULY"
							ValueStr = ValueStr.Substring(0, ValueStr.Length - 3)
						Case "PULZUS", "VERNYOMAS"
							ValueStr = ValueStr.Substring(0, ValueStr.Length - 4)
					End Select
					End If
					' Blood pressure is read as two three-digit parts at offsets 0 and 4, so
					' "130/085" puts 85 in column 0 and 130 in column 1. If either part is not
					' numeric, both are set to 0.
					If Target.Name = "VERNYOMAS" Then
						If IsNumeric(ValueStr.Substring(0, 3)) And IsNumeric(ValueStr.Substring(4, 3)) Then
							Ertek(CNT, 0) = CDbl(ValueStr.Substring(4, 3))
							Ertek(CNT, 1) = CDbl(ValueStr.Substring(0, 3))
						Else
							Ertek(CNT, 1) = 0
							Ertek(CNT, 0) = 0
						End If
					Else
						If IsNumeric(ValueStr) Then
							Ertek(CNT, 0) = CDbl(ValueStr)
						Else
							Ertek(CNT, 0) = 0
						End If
					End If
				End If
			Next

			Dim tChart As nedChart

			' Blood pressure is drawn as two lines from both Ertek columns. Every other
			' measurement is drawn as a single line.
			If Target.Name = "VERNYOMAS" Then
				tChart = New nedChart(ChartMode.DoubleLine, LineTitle, LableY, Datuma, Ertek)
			Else
				tChart = New nedChart(ChartMode.Line, LineTitle, LableY, Datuma, Ertek)
			End If

			' The chart opens as a popup anchored to the clicked control.
			NucleusApplication.ShowPopup(tChart, Target)
		End If
	End Sub

#End Region

End Class
