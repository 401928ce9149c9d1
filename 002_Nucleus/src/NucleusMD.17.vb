' Handles events raised by GUI controls on NucleusMD forms. After a selection dialog finishes, the
' chosen strings are copied into the target list view. Codes typed into list-view edit boxes are
' checked against lookup tables and expanded, and parent fields are filled from a person record.
' Other handlers open a calendar popup or the EU card dialog, build RTF text for an examination
' record and fill a CT report template. Selection handlers reach GetSelectionResult and
' GetTargetCtl on the sender late-bound and dispose the sender once its rows are copied.
Imports System.IO
Imports System.Reflection
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Common.nedReports.RtfWriter
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.nedRecept

Partial Public Class NucleusMD

  '*******************************************************************************************************
  '*   GUI-hoz kötött eseményekre (kiválasztás, kijelölés, stb) történő események kezelése reflectionnel *
  '*******************************************************************************************************

#Region "ListView events handlers"

  ''' <summary>
  '''   Sums the points of the OENO codes listed on the examination data panel
  ''' </summary>
  ''' <param name="v">nedListView or TableView object</param>
  Private Sub UpdateOenoPontok(v As Object)
    ' A nedTableView contributes its inner TableControl; any other argument is cast straight to
    ' nedListView, so an unrelated type throws InvalidCastException.
    Dim ctl As nedListView

    If TypeOf v Is nedTableView Then
      ctl = CType(v, nedTableView).TableControl
    Else
      ctl = CType(v, nedListView)
    End If

    ' The sum is computed only for a list placed directly on the VIZSGADATOK panel, and only when
    ' Pontok has rows; otherwise _PONTOK keeps its previous value.
    If TypeOf ctl.Parent Is nedFormPanel AndAlso ctl.Parent.Name = "VIZSGADATOK" AndAlso NucleusApp.DBConn.RunScalarQry("SELECT COUNT(1) FROM Pontok") > 0 Then
      Dim sum As Integer = 0
      For Each LVI As ListViewItem In ctl.Items
        ' Each row's first column holds an OENO code, and one scalar query runs per row; for
        ' example, rows worth 120 and 45 points give 165.
        sum += NucleusApp.DBConn.RunScalarQry("SELECT Pont FROM Pontok WHERE OENO='" & LVI.Text.Replace("'", "''") & "'")
      Next

      ' N0 with a space group separator shows whole numbers such as 12345 as "12 345".
      CType(ctl.Parent, nedFormPanel).SetControlValue("_PONTOK", sum.ToString("N0", New System.Globalization.NumberFormatInfo With {.NumberGroupSeparator = " "}))
    End If

  End Sub

  ''' <summary>
  ''' Expects selection strings shaped "[code] " followed by a 16-character field, two skipped
  ''' characters, then free text. With "]" at index 6, the code is characters 1 to 5, the field
  ''' starts at index 8 and the text at index 27. Strings with no "]" after the first character are
  ''' skipped, and strings too short for the fixed offsets make Substring throw.
  ''' </summary>
  Private Sub ProcessListViewADDVIZSG(sender As Object, e As EventArgs)
    Dim selvals() As String = sender.GetSelectionResult()
    Dim targetCtl As nedListView = sender.GetTargetCtl()
    Dim idx As Integer
    Dim newrow As ListViewItem

    ' The array is refilled for every selected string, and the fourth column is always left blank.
    Dim newvals(3) As String
    'remove the last row if it's empty
    idx = targetCtl.Items.Count - 1
    ' The trailing blank entry row is dropped first, so the new rows are not added after an empty
    ' line.
    If targetCtl.IsEmptyRow(idx) Then targetCtl.Items.RemoveAt(idx)
    For i As Integer = 0 To selvals.Length - 1
      idx = selvals(i).IndexOf("]")
      If idx > 0 Then
        newvals(0) = selvals(i).Substring(1, idx - 1)
        newvals(1) = selvals(i).Substring(idx + 2, 16)
        newvals(2) = selvals(i).Substring(idx + 21)
        newvals(3) = ""
        newrow = New ListViewItem(newvals)
        targetCtl.Items.Add(newrow)
      End If
    Next
    sender.Dispose()
  End Sub

  Private Sub ProcessListViewSzures(sender As Object, e As EventArgs)
    Dim selvals() As String = sender.GetSelectionResult()
    Dim targetCtl As nedListView = sender.GetTargetCtl()
    Dim idx As Integer
    Dim newrow As ListViewItem


    Dim newvals(1) As String
    'remove the last row if it's empty
    idx = targetCtl.Items.Count - 1
    If targetCtl.IsEmptyRow(idx) Then targetCtl.Items.RemoveAt(idx)
    For i As Integer = 0 To selvals.Length - 1
      ' Mid is 1-based: characters 2 to 4 become the code and everything from character 7 becomes
      ' the text, so "[K01] Szűrés" yields "K01" and "Szűrés".
      newvals(0) = Mid(selvals(i), 2, 3)
      newvals(1) = Mid(selvals(i), 7)
      newrow = New ListViewItem(newvals)
      targetCtl.Items.Add(newrow)
    Next
    ' Unlike the ADDVIZSG handler, a blank entry row is put back at the end of the list.
    targetCtl.AddEmptyRow()
    sender.Dispose()
  End Sub

  Private Sub ProcessListViewAFELH(sender As Object, e As EventArgs)
    Dim selvals() As String = sender.GetSelectionResult()
    Dim targetCtl As nedListView = sender.GetTargetCtl()
    Dim newrow As ListViewItem
    Dim newvals(3) As String
    ' The result is read as flat triples; items i and i+1 fill columns 0 and 1, item i+2 fills
    ' column 3. A length that is not a multiple of three throws IndexOutOfRangeException.
    For i As Integer = 0 To selvals.Length - 1 Step 3
      newvals(0) = selvals(i).Trim
      newvals(1) = selvals(i + 1).Trim
      newvals(2) = ""
      newvals(3) = selvals(i + 2).Trim
      newrow = New ListViewItem(newvals)
      targetCtl.Items.Add(newrow)
    Next
    sender.Dispose()
  End Sub

#End Region

#Region "TextInput/ListView helper events"

  ''' <summary>
  '''   Processes the text entered in some standard textboxes or listViews, used for some shortcut commands
  ''' </summary>
  ''' <param name="NLV">nedListView instance</param>
  Private Sub ProcessListViewBNO(NLV As nedListView)
    ' The branch taken depends on the edit box name; several names can pass through this method,
    ' each with its own shortcut rules.
    Dim tCtl As nedTextInput = NLV.EditBox
    Dim tempVal As String

    If tCtl.Name = "BNO" Then
      ' A value picked from a list arrives as "CODE5 - name", with " - " at positions 6 to 8; the
      ' name goes to BNO_NEV and the box is trimmed to the five-character code.
      If Mid(tCtl.Text, 6, 3) = " - " Then
        NLV.SetColumnText("BNO_NEV", Mid(tCtl.Text, 9))
        tCtl.Text = Mid(tCtl.Text, 1, 5)
      Else
        ' A four-character code is padded with "0", so "J039" becomes "J0390" and then goes
        ' through the five-character lookup.
        If Len(tCtl.Text) = 4 Then
          tCtl.Text &= "0"
        End If

        If Len(tCtl.Text) = 5 Then
          NLV.SetColumnText("BNO", tCtl.Text.ToUpper)
          tempVal = DataModel.Lists.GetBNOText(tCtl.Text)
          ' An empty lookup result counts as an unknown code, and both BNO columns are cleared.
          If tempVal.Length > 0 Then
            NLV.SetColumnText("BNO_NEV", tempVal)
          Else
            MsgBox("A beírt BNO szám nem létezik!", MsgBoxStyle.Exclamation, "BNO hiba")
            NLV.SetColumnText("BNO", "")
            NLV.SetColumnText("BNO_NEV", "")
          End If
        Else
          ' Lengths other than five clear both columns; the warning appears only if something was
          ' typed.
          If tCtl.Text <> "" Then MsgBox("A beírt BNO szám hibás!", MsgBoxStyle.Exclamation, "BNO hiba")
          NLV.SetColumnText("BNO", "")
          NLV.SetColumnText("BNO_NEV", "")
        End If
      End If

    End If
    'BNO_NEV
    If tCtl.Name = "BNO_NEV" And Mid(tCtl.Text, 6, 3) = " - " Then
      ' The BNO_NEV branch splits "CODE5 - name" the other way round, sending the code to the BNO
      ' column.
      NLV.SetColumnText("BNO", Mid(tCtl.Text, 1, 5))
      tCtl.Text = Mid(tCtl.Text, 9)
    End If
    'GOND_KEZD_OKA
    If tCtl.Name = "GOND_KEZD_OKA" And Mid(tCtl.Text, 2, 3) <> " - " Then
      ' Runs unless the text already has " - " at positions 2 to 4, the form of a one-character
      ' code with its value. A returned Nothing means no LISTS row matched.
      tempVal = NucleusApp.DBConn.RunScalarQry("SELECT Code + ' - ' + Value FROM LISTS WHERE Name='GOND_KEZD_OKA' AND Code='" & tCtl.Text.Replace("'", "''") & "'")
      If tempVal IsNot Nothing Then
        NLV.SetColumnText("GOND_KEZD_OKA", tempVal)
      Else
        MsgBox("A beírt gondozási ok kód nem létezik!", MsgBoxStyle.Exclamation, "Gondozás kezdete ok kód hiba")
        NLV.SetColumnText("GOND_KEZD_OKA", "")
      End If
    End If
    If tCtl.Name = "ELL_OK" And Mid(tCtl.Text, 2, 3) <> " - " Then
      ' Leading b, j or m, in either case, expand to fixed abbreviations; only other input is
      ' looked up as an ELL_OK code.
      If tCtl.Text.ToLower.StartsWith("b") Then
        tCtl.Text = "bal o."
      ElseIf tCtl.Text.ToLower.StartsWith("j") Then
        tCtl.Text = "jobb o."
      ElseIf tCtl.Text.ToLower.StartsWith("m") Then
        tCtl.Text = "mk. o."
      Else
        ' ellátási ok -a beekeretezett helyekre csak INDOKLÁSKODET kerülhet
        tempVal = ""
        ' Code 7 is never queried, so tempVal stays "" and the "not usable here" warning follows.
        If tCtl.Text <> "7" Then
          tempVal = NucleusApp.DBConn.RunScalarQry("SELECT Code + ' - ' + Value FROM LISTS WHERE Name='ELL_OK' AND Code='" & tCtl.Text.Replace("'", "''") & "'")
        End If
        If tempVal IsNot Nothing Then
          If tempVal = "" Then
            MsgBox("A beírt ellátási ok kód itt nem használható!", MsgBoxStyle.Exclamation, "Ellátási ok kód hiba")
            NLV.SetColumnText("ELL_OK", "")
          Else
            NLV.SetColumnText("ELL_OK", tempVal)
          End If
        Else
          MsgBox("A beírt ellátási ok kód nem létezik!", MsgBoxStyle.Exclamation, "Ellátási ok kód hiba")
          NLV.SetColumnText("ELL_OK", "")
        End If
      End If
    End If
  End Sub

#End Region

#Region "Gondozas"
  ''' <summary>
  '''   TAJ change event handler for the Gondozas form
  ''' </summary>
  ''' <param name="oPanel">Form panel control</param>
  ''' <param name="Ctl">The changed textbox control</param>
  ''' <param name="Selection">Should we show the selection box? True if it needs selecting</param>
  ''' <remarks>
  '''   Populates the data from the person table
  ''' </remarks>
  Private Sub GondTAJChanged(ByVal oPanel As nedFormPanel, ByVal Ctl As Control, Selection As Boolean)
    Dim TempTAJ As String
    ' In selection mode the TAJ comes from the record chosen in the patient search dialog;
    ' cancelling the dialog, which gives a RecID of zero or less, ends the handler.
    If Selection Then
      Dim RecID As Long = NucleusApp.AppForms.BetegKereso.ShowDlg(False)
      If RecID > 0 Then
        TempTAJ = NucleusApp.DBConn.RunScalarQry("SELECT TAJ FROM TAJ WHERE ROOT=" & RecID.ToString)
      Else
        Return
      End If
    Else
      TempTAJ = Ctl.Text
    End If
    ' Only 11-character TAJ values are looked up; any other length is ignored silently.
    If Len(TempTAJ) = 11 Then
      Dim oRec As DataModel.Person = DataModel.Person.GetPerson(DataModel.Person.GetID(TempTAJ), True)
      'ha van találat......
      If oRec IsNot Nothing AndAlso oRec.Nev <> "" Then
        ' Only the ANYA_TAJ control fills the mother's fields; every other control fills the
        ' father's.
        If Ctl.Name = "ANYA_TAJ" Then
          oPanel.SetControlValue("ANYA_TAJ", oRec.TAJ)
          oPanel.SetControlValue("ANYA_NEVE", oRec.Nev)
          oPanel.SetControlValue("ANYA_LAKCIM", oRec.Lakcim)
          oPanel.SetControlValue("ANYA_FOGL", oRec.Foglalkozas)
          oPanel.SetControlValue("ANYA_SZULIDO", oRec.SzulIdo)
        Else
          oPanel.SetControlValue("APA_TAJ", oRec.TAJ)
          oPanel.SetControlValue("APA_NEVE", oRec.Nev)
          oPanel.SetControlValue("APA_LAKCIM", oRec.Lakcim)
          oPanel.SetControlValue("APA_FOGL", oRec.Foglalkozas)
          oPanel.SetControlValue("APA_SZULIDO", oRec.SzulIdo)
        End If
      Else
        ' When no named person matches, the TAJ is passed to TAJCheckCDV instead.
        DataModel.Person.TAJCheckCDV(TempTAJ, True)
      End If
    End If
  End Sub

#End Region

#Region "Orvos home page"

  Private Sub SelectVisszRendTime(tPanel As nedFormPanel, tCtl As Control)
    ' With ACLs on, the calendar is limited to the current doctor's stamp number; otherwise
    ' Nothing is passed.
    Dim cal As New PraxisCalendar(If(NucleusApp.UseACLs, OrvosAdatok.PecsetSzam, Nothing))
    Dim cc As New CalendarCtl(cal, 10)
    Dim dt As Date = Today
    ' The calendar opens on the date already in VISSZA_DATUM if it parses, and on today otherwise.
    If IsDate(tPanel.GetControlValue("VISSZA_DATUM")) Then dt = CDate(tPanel.GetControlValue("VISSZA_DATUM"))
    cc.SetDate(dt)
    cc.UpdateEventsList()
    cc.TargetCtr = tPanel.GetControl("VISSZA_DATUM", False)
    NucleusApplication.ShowPopup(cc, tCtl)
  End Sub

#End Region

#Region "Vizsgalati lap"

  Private Function CreateMakroList([Type] As String) As List(Of String)
    ' The string parameter is compared with 1 by implicit conversion. Type 1 reads Data macros
    ' whose Version has that bit set, so Version 3 is included and Version 2 is not; any other
    ' value lists macro codes from the dictionary table.
    If [Type] = 1 Then
      Return NucleusApp.DBConn.RunSqlToList("SELECT RecordKey FROM Data WHERE RecordType='Makro' AND Version & " & [Type] & " = " & [Type] & " ORDER BY RecordKey")
    Else
      Return NucleusApp.DBConn.RunSqlToList("SELECT Code FROM " & NucleusApp.SzotarTable & " WHERE Name='Makro' ORDER BY Code")
    End If
  End Function

  ''' <summary>
  '''   EU Card lekérdezés vagy kezelés
  ''' </summary>
  ''' <param name="tPanel">Panel control</param>
  ''' <param name="tButton">Call button control</param>
  Private Sub ShowEUCard(tPanel As nedFormPanel, tButton As Control)
    Dim root As Long = tPanel.RecordRoot
    Dim id As Long = 0
    ' A record not yet saved has root 0, so no lookup runs and the dialog opens with id 0.
    If root > 0 Then
      id = NucleusApp.DBConn.RunScalarQry("SELECT ID FROM Data WHERE Root=" & root & " AND RecordType='EUCard'")
    End If
    Dim CardForm As EUCard
    If id > 0 Then
      CardForm = New EUCard(tButton, root, id)
    Else
      CardForm = New EUCard(tButton, root, 0)
    End If
    ' The dialog is modal and is disposed as soon as it closes.
    CardForm.ShowDialog()
    CardForm.Dispose()
  End Sub

#End Region

#Region "Fekvő és mozgó beteg"

  Private Function GetVizsgLapRtf(RecID As Long, FontName As String, FontSize As Integer) As String
    ' Builds a single A4 portrait paragraph with four bold headings, each followed by its content
    ' and a blank line; the rendered RTF string is returned.
    Dim rDoc As New telroZo.Common.nedReports.RtfWriter.RtfDocument(PaperSize.A4, PaperOrientation.Portrait, Lcid.Hungarian, FontName, FontSize)
    Dim para As RtfParagraph = rDoc.addParagraph
    Dim fnt As FontDescriptor = rDoc.createFont(FontName)

    ' Panaszok
    para.AddText("Panaszok:" & vbCrLf, fnt, FontSize, FontStyleFlag.Bold)
    para.AddText(GetPanaszok(RecID, False))
    para.AddText(vbCrLf & vbCrLf)

    ' Vizsgálatok
    para.AddText("Vizsgálatok:" & vbCrLf, fnt, FontSize, FontStyleFlag.Bold)
    para.AddText(DataModel.Kartonok.VizsgalatiLap.GetVizsgalatokFormatted(RecID, False))
    para.AddText(vbCrLf & vbCrLf)

    ' "Orvosi vélemény:"
    para.AddText("Orvosi vélemény:" & vbCrLf, fnt, FontSize, FontStyleFlag.Bold)
    ' The diagnosis list and its line break are added only when non-empty; the free-text opinion
    ' always follows.
    Dim content As String = FormatDiagList(GetAktualisDiagList(RecID), False)
    If Not String.IsNullOrEmpty(content) Then
      para.AddText(content)
      para.AddText(vbCrLf)
    End If
    para.AddText(GetOrvosiVelemeny(RecID, False))
    para.AddText(vbCrLf & vbCrLf)

    ' Terápia:
    para.AddText("Terápia:" & vbCrLf, fnt, FontSize, FontStyleFlag.Bold)
    content = Gyogyszereles.FormatAktGyszerList(DataModel.Kartonok.VizsgalatiLap.FelirtGyogyszerList(RecID), False)
    If Not String.IsNullOrEmpty(content) Then
      ' The prescribed-drug list is written one point smaller than the body text.
      para.AddText(content, fnt, FontSize - 1)
      para.AddText(vbCrLf)
    End If
    para.AddText(DataModel.Kartonok.VizsgalatiLap.GetTerapia(RecID, False))
    para.AddText(vbCrLf & vbCrLf)

    Return rDoc.render
  End Function

#End Region

#Region "Leletek"

  Private Sub PrintCTLelet(tForm As nedForm)

    Dim scale As Single = NucleusApp.GUI.DPIScale
    Dim UseCopy As Boolean = False
    Dim Preview As Boolean = False

    ' RootID is taken from the form's ExtraID and identifies the person; ParentID is the form's
    ' record.
    Dim mrtf As New telroZo.Nucleus.Common.RTFDocument(scale, UseCopy, Preview, AddressOf CallBack)
    mrtf.RootID = tForm.ExtraID
    mrtf.ParentID = tForm.RecID
    Dim Pers As DataModel.Person = DataModel.Person.GetPerson(mrtf.RootID, True)

    ' tRow is the row of table 3 that receives the next section, and it advances only when a
    ' section writes text.
    Dim tRow As Integer = 2 ' dinamikus!!!
    Dim Appended = 0

    ' If loading failed, the document is disposed before it is registered with FormMgr or shown.
    If Not mrtf.Loaded Then
      mrtf.Dispose()
      Exit Sub
    End If

    mrtf.SetPersPwd = NucleusApp.GlobalOptions.UsePdfPwd

    NucleusApp.FormMgr.Add(mrtf)
    mrtf.LogoFile = NucleusApp.AppConfig.Logo
    mrtf.RootID = tForm.ExtraID
    mrtf.DocumentType = "CT Lelet"
    mrtf.DocumentTitle = "CT vizsgálat"

    mrtf.Show()

    ' The template comes from an embedded resource; AddCellText addresses cells as table, row,
    ' column.
    mrtf.LoadTemplate(New StreamReader(Assembly.GetExecutingAssembly.GetManifestResourceStream("Nucleus.SZLAP1.rtf")), False)
    mrtf.SetToA4()
    mrtf.ShowLogo()

    'Betegadatok
    mrtf.AddCellText(1, 1, 1, "CT vizsgálat lelet")
    mrtf.AddCellText(2, 1, 2, Pers.Nev)
    mrtf.AddCellText(2, 1, 4, NucleusApp.SzolgaltatoAdatok.Azonosito)
    mrtf.AddCellText(2, 2, 2, Pers.SzulIdo)
    mrtf.AddCellText(2, 4, 2, tForm.GetControlValue("SZURNAPLO", "SZURDAT") & " " & tForm.GetControlValue("SZURNAPLO", "SZURTIME"))
    mrtf.AddCellText(2, 4, 4, tForm.GetControlValue("SZURNAPLO", "SZURESSORSZAM"))

    Dim ctPanel As nedFormPanel = tForm.FindPanel("CT")
    If ctPanel IsNot Nothing Then
      Dim ft As nedFormattedTextBox = ctPanel.GetControl("CTLELET", False)
      If Not ft.IsEmpty Then
        mrtf.FormatCellText(3, tRow, 1, telroZo.Nucleus.Common.RTFDocument.FontStyle.bold)
        mrtf.AddCellText(3, tRow, 1, "CT vizsgálat:" & vbCrLf)
        ' The True flag inserts the box's content as RTF, keeping its formatting.
        mrtf.AddCellText(3, tRow, 1, ft.Rtf, True, False)
        tRow += 1
      End If
      If Not CType(ctPanel.GetControl("CTDIAG", False), nedListView).IsEmpty Then
        mrtf.AddCellText(3, tRow, 1, "Diagnózis:" & vbCrLf)
        mrtf.AddCellText(3, tRow, 1, ctPanel.GetListViewContentFormatted("CTDIAG", "{0} - {1}", vbCrLf), False, False)
        ' The diagnosis and the reporter share one row. Appended records that the row received text.
        Appended = 1
      End If
      Dim tempString As String = ctPanel.GetControlValue("LELETEZO")
      If Not String.IsNullOrEmpty(tempString) Then
        ' A line break goes in front of the reporter only when the diagnosis already wrote into
        ' the same row.
        mrtf.AddCellText(3, tRow, 1, IIf(Appended = 1, vbCrLf, "") & "Leletezte: " & tempString & vbCrLf, False, False)
        Appended = 1
      End If
      ' For example, with CT text, a diagnosis and a reporter all present, the CT text fills row
      ' 2, diagnosis and reporter share row 3, and tRow ends at 4.
      tRow += Appended
      Appended = 0
    End If
  End Sub

#End Region

End Class
