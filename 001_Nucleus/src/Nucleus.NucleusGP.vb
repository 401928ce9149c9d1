' Builds RTF or plain-text fragments from stored record data, and drives the F2 lookup popups and
' the vaccination table actions of the form panels. FormatKronbetegsList and FormatAlapstatuszRTF
' write with RtfWriter, and the latter can append into a document the caller supplies. F2Lists
' maps the triggering field to a list. The list comes from SQL or from the age- and sex-filtered
' helpers CreateOltasokF2List and CreateSzuresekF2List, and is shown as a popup with a selection
' callback; F1Lists is called whenever no list results. TorlOltas and UjOltas remove or add a
' vaccination entry and refresh its table.
Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Common.nedReports
Imports telroZo.Common.nedReports.RtfWriter
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.Common.DataModel.Kartonok

Partial Public Class NucleusGP

#Region "Kronbetegsegek"

	''' <summary>
	''' In RTF mode it writes a bold heading, then each item on its own line, all in one paragraph,
	''' and returns the rendered document. In plain mode there is no heading and each item is
	''' followed by a newline, so {"A","B"} gives "A" &amp; vbNewLine &amp; "B" &amp; vbNewLine. A
	''' Nothing list yields the heading alone in RTF mode and "" in plain mode.
	''' </summary>
	Private Function FormatKronbetegsList(ByVal BetList As List(Of String), ByVal ReturnAsRtf As Boolean) As String

		If ReturnAsRtf Then
			Dim document As New RtfWriter.RtfDocument(RtfWriter.PaperSize.A4, RtfWriter.PaperOrientation.Portrait, RtfWriter.Lcid.Default, NucleusApp.GUI.RTFDocDefaultFont.FontFamily.Name, NucleusApp.GUI.RTFDocDefaultFont.Size)
			Dim para As RtfWriter.RtfParagraph = document.addParagraph()
			' Only the heading uses this explicit font; the items take the paragraph's default
			' formatting.
			Dim aFont = document.createFont(NucleusApp.GUI.RTFDocDefaultFont.FontFamily.Name)

			para.AddText("Krónikus betegségek:" & vbNewLine, aFont, NucleusApp.GUI.RTFDocDefaultFont.Size, FontStyleFlag.Bold)
			If BetList IsNot Nothing Then
				For Each elem As String In BetList
					para.AddText(elem & vbNewLine)
				Next
			End If

			FormatKronbetegsList = document.render
		Else
			Dim retVal As String = ""
			If BetList IsNot Nothing Then
				For Each elem As String In BetList
					retVal &= elem & vbNewLine
				Next
			End If
			FormatKronbetegsList = retVal
		End If
	End Function

#End Region

	''' <summary>
	''' The RTF mode reads the KORELOZMENYEK attribute and the plain mode reads _KORELOZMENYEK from
	''' the same record. Both return "" when no Korelozm record exists under RootID.
	''' </summary>
	Private Function GetKorelozmenyStr(ByVal RootID As Long, Optional ByVal ReturnAsRtf As Boolean = True) As String
		Dim korXML As String = NucleusApp.DBConn.GetDataXML("RecordType='Korelozm' and Root = " & RootID)
		Dim retVal = ""
		If Not String.IsNullOrEmpty(korXML) Then
			If ReturnAsRtf Then
				retVal = XmlFunctions.GetXMLAttribute(korXML, "KORELOZMENYEK")
			Else
				retVal = XmlFunctions.GetXMLAttribute(korXML, "_KORELOZMENYEK")
			End If
		End If
		Return retVal
	End Function

	''' <summary>
	''' Works in two modes. With document Nothing it builds its own A4 document and returns the
	''' rendered RTF. With a document given it appends into it and returns "", leaving rendering to
	''' the caller. An XML with no Record attributes adds nothing and returns "" in both modes.
	''' </summary>
	Private Function FormatAlapstatuszRTF(ByVal XML As String, document As RtfWriter.RtfDocument) As String
		Dim alap As Hashtable = XmlFunctions.GetXMLAttributes(XML, "Record")
		Dim retDoc As RtfDocument = document
		If alap.Count > 0 Then
			Dim para As RtfParagraph
			Dim aFont As RtfWriter.FontDescriptor
			If retDoc Is Nothing Then
				retDoc = New RtfWriter.RtfDocument(RtfWriter.PaperSize.A4, RtfWriter.PaperOrientation.Portrait, RtfWriter.Lcid.Default, NucleusApp.GUI.RTFDocDefaultFont.FontFamily.Name, NucleusApp.GUI.RTFDocDefaultFont.Size)
				aFont = retDoc.createFont(NucleusApp.GUI.RTFDocDefaultFont.FontFamily.Name)
			Else
				' An existing document's default font is reused so the bold headings match its
				' content.
				aFont = retDoc.DefaultCharFormat.Font
			End If
			para = retDoc.addParagraph()
			para.AddText("Testi fejlettség:" & vbNewLine, aFont, NucleusApp.GUI.RTFDocDefaultFont.Size, RtfWriter.FontStyleFlag.Bold)
			' A line is written only when its attribute has a value; a key missing from the
			' Hashtable compares equal to "" here and is skipped the same way.
			If alap("MAGASSAG") <> "" Then para.AddText("Testmagasság: " & alap("MAGASSAG") & vbNewLine)
			If alap("TESTSULY") <> "" Then para.AddText("Testsúly: " & alap("TESTSULY") & vbNewLine)
			If alap("DEREKKORF") <> "" Then para.AddText("Derékkörfogat: " & alap("DEREKKORF") & vbNewLine)
			If alap("FEJKORFOGAT") <> "" Then para.AddText("Fejkörfogat: " & alap("FEJKORFOGAT") & vbNewLine)
			If alap("MELLKORFOGAT") <> "" Then para.AddText("Mellkas körfogat: " & alap("MELLKORFOGAT") & vbNewLine)
			para.AddText(vbNewLine)
			para.AddText("Alapstátusz:" & vbNewLine, aFont, NucleusApp.GUI.RTFDocDefaultFont.Size, RtfWriter.FontStyleFlag.Bold)
			' Only VERCSOPORT gates this line, so an empty RHFAKTOR still prints its label.
			If alap("VERCSOPORT") <> "" Then para.AddText("Vércsoport: " & alap("VERCSOPORT") & " RH. fakt.: " & alap("RHFAKTOR") & vbNewLine)
			If alap("STATUS_KOLDOK") <> "" Then para.AddText("Köldök: " & alap("STATUS_KOLDOK") & vbNewLine)
			If alap("STATUS_BOR") <> "" Then para.AddText("Bőr: " & alap("STATUS_BOR") & vbNewLine)
			If alap("STATUS_NYHARTYA") <> "" Then para.AddText("Nyálkahártya: " & alap("STATUS_NYHARTYA") & vbNewLine)
			If alap("STATUS_NYCSOMOK") <> "" Then para.AddText("Nyirokcsomók: " & alap("STATUS_NYCSOMOK") & vbNewLine)
			If alap("STATUS_GARAT") <> "" Then para.AddText("Garat: " & alap("STATUS_GARAT") & vbNewLine)
			If alap("STATUS_FOGAZAT") <> "" Then para.AddText("Fogazat: " & alap("STATUS_FOGAZAT") & vbNewLine)
			If alap("STATUS_HALLAS") <> "" Then para.AddText("Hallás: " & alap("STATUS_HALLAS") & vbNewLine)
			If alap("STATUS_LATAS") <> "" Then para.AddText("Látás: " & alap("STATUS_LATAS") & vbNewLine)
			If alap("STATUS_EMLO") <> "" Then para.AddText("Emlő: " & alap("STATUS_EMLO") & vbNewLine)
			If alap("STATUS_MELLKAS") <> "" Then para.AddText("Mellkas: " & alap("STATUS_MELLKAS") & vbNewLine)
			If alap("STATUS_SZIV") <> "" Then para.AddText("Szív: " & alap("STATUS_SZIV") & vbNewLine)
			If alap("STATUS_TUDO") <> "" Then para.AddText("Tüdő: " & alap("STATUS_TUDO") & vbNewLine)
			If alap("STATUS_HAS") <> "" Then para.AddText("Has: " & alap("STATUS_HAS") & vbNewLine)
			If alap("STATUS_MAJ") <> "" Then para.AddText("Máj: " & alap("STATUS_MAJ") & vbNewLine)
			If alap("STATUS_LEP") <> "" Then para.AddText("Lép: " & alap("STATUS_LEP") & vbNewLine)
			If alap("STATUS_EREK") <> "" Then para.AddText("Erek: " & alap("STATUS_EREK") & vbNewLine)
			If alap("STATUS_ERZEKSZ") <> "" Then para.AddText("Érzékszervek: " & alap("STATUS_ERZEKSZ") & vbNewLine)
			If alap("STATUS_MOZGASSZ") <> "" Then para.AddText("Mozgásszervek: " & alap("STATUS_MOZGASSZ") & vbNewLine)
			If alap("STATUS_CSIPOK") <> "" Then para.AddText("Csípők: " & alap("STATUS_CSIPOK") & vbNewLine)
			If alap("STATUS_CSONTR") <> "" Then para.AddText("Csontrendszer: " & alap("STATUS_CSONTR") & vbNewLine)
			If alap("STATUS_IZOMZAT") <> "" Then para.AddText("Izomzat: " & alap("STATUS_IZOMZAT") & vbNewLine)
			If alap("STATUS_IVARSZ") <> "" Then para.AddText("Húgy- és ivarszervek: " & alap("STATUS_IVARSZ") & vbNewLine)
			If alap("STATUS_IDEGRSZ") <> "" Then para.AddText("Idegrendszer: " & alap("STATUS_IDEGRSZ") & vbNewLine)
			If alap("STATUS_PSYCHOM") <> "" Then para.AddText("Psychomotoros fejlettség: " & alap("STATUS_PSYCHOM") & vbNewLine)
			If alap("FEJL_REND") <> "" Then para.AddText("Fejlődési rendellenességek: " & alap("FEJL_REND") & vbNewLine)
			' This free-text status is appended without any label.
			If alap("STATUS_EGYEB") <> "" Then para.AddText(alap("STATUS_EGYEB") & vbNewLine)
			para.AddText(vbNewLine)
			alap.Clear()
		End If
		' Only a document created here is rendered; an appended one is returned as "".
		If document Is Nothing AndAlso retDoc IsNot Nothing Then
			Return retDoc.render
		Else
			Return ""
		End If
	End Function

	''' <summary>
	''' ListName starts from the event source, but the two macro messages override it. The Select
	''' either fills imlist or handles the field directly. CSALADI_NEV and KGY_KOD leave imlist
	''' Nothing, so they also reach the F1Lists fallback below.
	''' </summary>
	Private Sub F2Lists(ByVal tPanel As nedFormPanel, ByVal tForm As Object, ByVal e As oEventArgs)
		Dim imlist As List(Of String) = Nothing
		Dim listmode As nedPopup.ListMode = nedPopup.ListMode.SimpleList
		Dim listCallBack As New EventHandler(AddressOf NucleusApp.F2PopupCallback)
		Dim ListName = e.Source
		If e.Message = "TorzsLapMakrok" Or e.Message = "VizsLapMakrok" Then ListName = e.Message

		' On panels whose name starts with Tovabbkuld, or on the three named panels, the BNO
		' fields use the BNO_V option lists instead of the full BNO table.
		If ListName = "BNO" Or ListName = "BNO_NEV" Then
			If tPanel.Name.StartsWith("Tovabbkuld") OrElse tPanel.name = "ORVOSIVELEMENY" OrElse tPanel.name = "TAPPENZNAPLO" OrElse tPanel.name = "NOVERNAPLO" Then
				ListName = "BNO_V"
			End If
		End If
		Select Case ListName
			Case "CSALADI_NEV"
				Dim BetNr As Long
				BetNr = NucleusApp.AppForms.BetegKereso.ShowDlg(False)
				' A result of zero or less means no patient was picked, and the panel is left
				' unchanged.
				If BetNr > 0 Then
					Dim pers As Person = Person.GetPerson(BetNr, True)
					' The name is split at the first space. "Kiss Anna Mária" fills CSALADI_NEV
					' with "Kiss" and KERESZTNEV with "Anna Mária". With no space, or a space at
					' index 0, the whole name goes into CSALADI_NEV.
					Dim i = pers.Nev.IndexOf(" ")
					If i > 0 Then
						tPanel.SetControlValue("CSALADI_NEV", pers.Nev.Substring(0, i))
						tPanel.SetControlValue("KERESZTNEV", pers.Nev.Substring(i + 1))
					Else
						tPanel.SetControlValue("CSALADI_NEV", pers.Nev)
					End If
					' Only the first four characters of SzulIdo are kept, so SzulIdo must have at
					' least four characters.
					tPanel.SetControlValue("SZULETETT", pers.SzulIdo.Substring(0, 4))
					Dim CurrXML As String = NucleusApp.DBConn.GetDataXML("ID = " & BetNr)
					' When KIJELENT_JC is "Meghalt", the first four characters of KIJELENT_IDO
					' fill ELHUNYT.
					If XmlFunctions.GetXMLAttribute(CurrXML, "KIJELENT_JC") = "Meghalt" Then
						tPanel.SetControlValue("ELHUNYT", Mid(XmlFunctions.GetXMLAttribute(CurrXML, "KIJELENT_IDO"), 1, 4))
					End If
					tPanel.PopulateListview("KRON_BETEGSEGEK", Person.GetKronbetegsList(BetNr), Nothing)
				End If
			Case "INTEZMENY"
				imlist = NucleusApp.DBConn.RunSqlToList("SELECT DISTINCT MEGYE FROM INTEZMENYEK ORDER BY MEGYE")
			Case "VIZSGALATOK"
				imlist = NucleusApp.DBConn.RunSqlToList("SELECT Value FROM Lists WHERE Name='VIZSGALATOK_2' ORDER BY Value")
			Case "BNO", "BNO_NEV"
				imlist = NucleusApp.DBConn.RunSqlToList("SELECT BNO + ' - ' + NEV FROM BNO WHERE JEL='FCS' ORDER BY BNO")
			Case "BNO_V"
				If tPanel.Name = "ORVOSIVELEMENY" Then
					imlist = NucleusApp.DBConn.RunSqlToList("SELECT Code FROM Lists WHERE Name='ExtBNOOpciok' ORDER BY Code")
				Else
					imlist = NucleusApp.DBConn.RunSqlToList("SELECT Code FROM Lists WHERE Name='BNOOpciok' ORDER BY Code")
				End If
			Case "SZURES"
				' The two detail-list cases swap the default F2PopupCallback for their own row
				' handlers.
				imlist = CreateSzuresekF2List(tPanel)
				listmode = nedPopup.ListMode.DetailList
				listCallBack = New EventHandler(AddressOf ProcessListViewSzures)
			Case "OLTASOK"
				imlist = CreateOltasokF2List(tPanel)
				listmode = nedPopup.ListMode.DetailList
				listCallBack = New EventHandler(AddressOf ProcessListViewOltasok)
			Case "TorzsLapMakrok"
				' The "1" and "2" arguments select which macro list CreateMakroList returns for
				' each message.
				imlist = CreateMakroList("1")
				listCallBack = New EventHandler(AddressOf MacroFunctions.ProcessMakro)
			Case "VizsLapMakrok"
				imlist = CreateMakroList("2")
				listCallBack = New EventHandler(AddressOf MacroFunctions.ProcessMakro)
			Case "KGY_KOD"
				NucleusApplication.ShowPopup(New IntezmenyKereso(e.Target, NucleusApp.SzolgaltatoAdatok.Megye, "JAR"), e.Target)
			Case Else
				' Only lists whose ListType is TwoLevel get a popup here, showing their distinct
				' codes. Quotes in ListName are doubled before it enters the SQL text.
				If CStr(NucleusApp.DBConn.RunScalarQry("SELECT ListType FROM LISTS WHERE Name='" & Replace(ListName, "'", "''") & "'")) = "TwoLevel" Then
					imlist = NucleusApp.DBConn.RunSqlToList("SELECT Distinct Code FROM LISTS WHERE Name='" & Replace(ListName, "'", "''") & "' ORDER BY Code")
				End If
		End Select
		If imlist IsNot Nothing AndAlso imlist.Count > 0 Then
			' The "_P" suffix is added only to the name passed to the popup.
			ListName &= "_P"
			NucleusApp.ShowPopup(listmode, imlist, ListName, e.Target, nedPopup.SelectionAction.ReplaceText, listCallBack)
			imlist.Clear()
		Else
			F1Lists(tPanel, tForm, e)
		End If

	End Sub

	''' <summary>
	''' The age unit is years ("E"), or months ("H") under 3 years. A 20-month-old child queries
	''' with korcs 20 and unit "H". A row matches when its NEM equals the patient's or is NULL, its
	''' unit matches, and the age lies in KORTOL..KORIG or equals KORTOL on an open-ended row. The
	''' form's Content must be a VizsgalatiLap or the cast throws.
	''' </summary>
	Private Function CreateOltasokF2List(ByVal panel As nedFormPanel) As List(Of String)
		Dim Person As Person = DirectCast(DirectCast(panel.FindForm, nedForm).Content, VizsgalatiLap).PersonalData
		Dim korcs = Person.Eletkor(DateIntervals.Years)
		Dim idegys = "E"

		If korcs < 3 Then
			korcs = Person.Eletkor(DateIntervals.Months)
			idegys = "H"
		End If

		Dim qryStr = $"SELECT DISTINCT ONEV FROM OLTASOK WHERE (NEM='{Replace(Person.Nem, "'", "''")}' OR NEM IS NULL) AND IDEGYS='{idegys}' AND ({korcs} BETWEEN KORTOL AND KORIG OR (KORTOL={korcs} AND KORIG IS NULL))"
		Return NucleusApp.DBConn.RunSqlToList(qryStr)
	End Function

	''' <summary>
	''' The age unit falls from years ("E") to months ("H") to days ("N") whenever the count is
	''' below 1, a lower threshold than CreateOltasokF2List's 3 years. Candidate screenings matching
	''' age and sex are loaded, then the recorded screenings from CreateSzuresekList remove those
	''' repeated too soon.
	''' </summary>
	Private Function CreateSzuresekF2List(ByVal panel As nedFormPanel) As List(Of String)
		Dim retVal As New List(Of String)
		Dim SzuresekDataTable As DataTable
		Dim FullSzuresekList As DataTable
		Dim TmpForm As nedForm = DirectCast(panel.FindForm, nedForm)
		Dim Person As Person = DirectCast(TmpForm.Content, VizsgalatiLap).PersonalData
		SzuresekDataTable = CreateSzuresekList(TmpForm.ExtraID, panel.RecordRoot)
		Dim korcs As Integer = Person.Eletkor(DateIntervals.Years)
		Dim idegys As String = "E"
		If korcs < 1 Then
			korcs = Person.Eletkor(DateIntervals.Months)
			idegys = "H"
		End If
		If korcs < 1 Then
			korcs = Person.Eletkor(DateIntervals.Days)
			idegys = "N"
		End If
		FullSzuresekList = NucleusApp.DBConn.RunSqlToTable("SELECT S_KOD, S_NEV, S_TIP, ISM_EV FROM SZURESEK WHERE (NEM = '" & Replace(Person.Nem, "'", "''") & "' OR NEM IS NULL) AND IDEGYS = '" & idegys & "' AND (" & korcs & " BETWEEN KORTOL AND KORIG OR (KORTOL=" & korcs & " AND KORIG IS NULL)) ORDER BY S_KOD")
		' A Nothing result from the query yields an empty list.
		If FullSzuresekList IsNot Nothing Then
			If SzuresekDataTable.Rows.Count > 0 Then
				For Each row As DataRow In SzuresekDataTable.Rows
					Dim SzDat As String = CStr(row("Dátum"))
					' The first three characters of the recorded SZURES value are its code,
					' matched against S_KOD.
					Dim SzKod As String = Mid(CStr(row("SZURES")), 1, 3)
					Dim selectRes() As DataRow = FullSzuresekList.Select("S_KOD='" & SzKod & "'")
					Dim iMIN As Integer
					For j As Integer = 0 To selectRes.Length - 1

						' A NULL ISM_EV is treated as a one-year repeat interval.
						If IsDBNull(selectRes(j)("ISM_EV")) Then
							iMIN = 1
						Else
							iMIN = CInt(selectRes(j)("ISM_EV"))
						End If

						' Entries are pruned only for year-based ages above 2. An entry is removed
						' when the month count CalcEletkor gives for the recorded date is below
						' ISM_EV*12-3. For ISM_EV 2 the limit is 21: a count of 18 removes the
						' entry, while 22 keeps it.
						If idegys = "E" AndAlso korcs > 2 Then
							If Person.CalcEletkor(SzDat, DateIntervals.Months) < (iMIN * 12 - 3) Then
								FullSzuresekList.Rows.Remove(selectRes(j))
							End If
						End If
					Next
				Next
				SzuresekDataTable.Clear()
				SzuresekDataTable.Dispose()
			End If

			For Each row As DataRow In FullSzuresekList.Rows
				' Each entry reads "[S_KOD] S_NEV".
				retVal.Add("[" & CStr(row("S_KOD")) & "] " & CStr(row("S_NEV")))
			Next
			FullSzuresekList.Clear()
			FullSzuresekList.Dispose()
		End If
		Return retVal
	End Function

	''' <summary>
	''' The calendar is modal and is disposed after it closes.
	''' </summary>
	Private Sub BetegNaptar(ByVal Root As Long)
		Dim NapDlg As New BetegCalendar(Root, Nothing)
		NapDlg.ShowDialog()
		NapDlg.Dispose()
	End Sub

  ''' <summary>
  ''' An entry can be deleted only when XMLSD has a row with its ID as XID and REF 0; any other
  ''' entry gets an error message. After confirmation the data is deleted first, then the table row
  ''' is removed.
  ''' </summary>
  Private Sub TorlOltas(tPanel As nedFormPanel)
    Dim oTable = CType(tPanel.GetControl("_OLTASOK", False), nedTableView)
    If oTable IsNot Nothing AndAlso oTable.SelectedRecord IsNot Nothing Then
      Dim selID = oTable.SelectedID
      If NucleusApp.DBConn.RunScalarQry("SELECT TOP(1) 1 FROM XMLSD WHERE XID=" & selID.ToString & " AND REF=0") IsNot Nothing Then
        If NucleusApplication.ShowYesNoQuestion("Oltás törlése", "Biztos, hogy törli a kiválasztott oltás bejegyzést?", tPanel.FindForm()) Then
          XmlData.Delete(NucleusApp.DBConn.DBClient, selID.ToString)
          oTable.DeleteTableRow(selID)
        End If
      Else
        NucleusApplication.ShowError("Oltás törlése", "Ezt a bejegyzést innét nem törölheti!", tPanel.FindForm())
      End If
    Else
      NucleusApplication.ShowWarrning("Oltás törlése", "Nincs kiválasztotva oltás bejegyzés!", tPanel.FindForm())
    End If
  End Sub

  ''' <summary>
  ''' On OK the dialog values become an OltasRec, saved under the form's ExtraID, and the table is
  ''' reloaded. The form's Content must be a Torzskarton.
  ''' </summary>
  Private Sub UjOltas(tPanel As nedFormPanel)
    Dim oltdlg As New PanelDialog("Új oltás bejegyzés", "UjOltas", 0,
                            AddressOf CallBack, True, NucleusApp.GUI.KartScale, NucleusApp.GUI.DPIScale)
    If oltdlg.ShowDialog = Windows.Forms.DialogResult.OK Then
      Dim RootForm = DirectCast(tPanel.FindForm, nedForm)
      Dim UjOltasPanel = oltdlg.GetDialogPanel
      Dim korlapPanel = DirectCast(RootForm.Content, Torzskarton)

      Dim datum As Date
      ' An empty or unparseable DATUM falls back to today's date.
      If Not DateTime.TryParse(UjOltasPanel.GetControlValue("DATUM"), datum) Then datum = Today

      Dim newOltas = New OltasRec("", UjOltasPanel.GetControlValue("Oltóanyag"), UjOltasPanel.GetControlValue("OLT_A_SZ"), datum, "", UjOltasPanel.GetControlValue("MEGJEGYZ"))
      newOltas.Save(RootForm.ExtraID, 0)

      korlapPanel.LoadOltasok(Nothing)
    End If
    ' The dialog is disposed whether or not it closed with OK.
    oltdlg.Dispose()
  End Sub


End Class
