' Opens and fills examination-sheet forms, batch-saves fitness reports for an employer, stores
' report forms in the database, fills archive forms panel by panel, and assigns serial numbers to
' new records. Data comes from NucleusApp.DBConn queries and goes into form panels through
' SetControlValue and PopulatePanel. It goes back to the database through SaveReportToDB and
' RunSqlUpdtRecord. Several steps depend on order: a form's Content is set before it is read back,
' a karton is opened before its frame is looked up, and follow-up updates run only after a report
' has been saved.
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Layouts
Imports telroZo.Common.nedForms.Enums
Imports telroZo.Common.nedReports


Partial Public Class NucleusCO

  'Vizsgalati lapot kezd
  Friend Sub UjVizsgalatiLap(ID As Long)

    ' A UserLevel above 2 is refused with a warning. Only levels 1 and 2 get past this point, and
    ' further down those two levels decide where the ORVKOD stamp number comes from.
    If NucleusApp.LoggedInUser.UserLevel > 2 Then
      MsgBox("Asszisztensi belépéssel nem lehet új vizsgálati lapot kezdeni!", MsgBoxStyle.Exclamation, "Alacsony jogosultsági szint")
      Exit Sub
    End If

    Dim Form As nedForms.nedForm
    Dim Panel As nedForms.nedFormPanel
    Dim LastTorzskart As Object
    Dim dt As DataTable

    ' Max(RecordID) is DBNull when the patient has no examination sheet with today's DateOpen.
    ' DateOpen is compared as yyyyMMdd text.
    LastTorzskart = NucleusApp.DBConn.RunScalarQry("SELECT Max(RecordID) FROM Kartonok WHERE Type='Vizsgalatilap' AND DateOpen='" & Today.ToString("yyyyMMdd") & "' AND ROOT=" & ID)
    If Not IsDBNull(LastTorzskart) Then
      ' Yes reopens today's latest sheet and stops, Cancel stops, and No falls through to create a
      ' new sheet.
      Select Case MsgBox("Ennek a betegnek ma már lett vizsgálati lap nyitva." & vbCr & vbLf & "Megnyitja a beteg mai utolsó vizsgálati lapját, vagy új vizsgálati lapot kezd?" & vbCr & vbLf & "(Igen: a mai utolsó karton megnyitása, Nem: új vizsgálati lap kezdése)", MsgBoxStyle.YesNoCancel, "Új vizsgálat")
        Case MsgBoxResult.Yes
          OpenKarton(LastTorzskart)
          Exit Sub
        Case MsgBoxResult.Cancel
          Exit Sub
      End Select
    End If

    'A vizsgalati lap panel legujabb verzioszamanak kikeresese
    dt = NucleusApp.DBConn.RunSqlToTable("SELECT ResourceName, Version FROM Config WHERE Configpar='VizsgalatiLap'")
    If Not dt Is Nothing Then
      ' The panel resource name and version come from the first Config row, and the patient ID is
      ' passed as the root.
      Form = NucleusApp.LaunchForm(dt.Rows(0)("ResourceName"), CInt(dt.Rows(0)("Version")), ID, 0, False)
      If Form Is Nothing = False Then
        ' Content must be assigned here because it is cast back to VizsgalatiLap further down.
        ' Record ID 0 marks a new sheet under patient ID.
        Form.Content = New Common.DataModel.Kartonok.VizsgalatiLap(0, ID)
        Panel = Form.FindPanel("BETEGFORGNAPLO")
        If Panel Is Nothing = False Then
          'Torzsadat felhasznalasa:
          Dim regiszterszam As String = NucleusApp.DBConn.RunScalarQry("SELECT RecordKey FROM Data WHERE ID=" & ID)
          Dim patientname As String = NucleusApp.DBConn.RunScalarQry("SELECT RecordKey FROM Data WHERE Root=" & ID & " AND RecordType='SzemAdatok'")
          Dim torzskart As String = NucleusApp.DBConn.RunScalarQry("SELECT RecordKey FROM Data WHERE Root=" & ID & " AND RecordType='Torzskart'")
          Dim szuldat As String = GetXMLAttribute(NucleusApp.DBConn.GetDataXML("Root=" & ID & " AND RecordType='SzemAdatok'"), "SZUL_IDO")
          Dim taj As String = NucleusApp.DBConn.RunScalarQry("SELECT TAJ FROM TAJ WHERE Root=" & ID)

          Panel.SetControlValue("REGISZTERSZAM", regiszterszam)
          Panel.SetControlValue("_BETEG_ADATAI", patientname)
          Panel.SetControlValue("_TORZSKART_ERV", torzskart)

          ' Level 1 takes the stamp number from OrvosAdatok, and level 2 takes it from the
          ' logged-in user's OrvosInfo.
          If NucleusApp.LoggedInUser.UserLevel = 1 Then
            Panel.SetControlValue("ORVKOD", OrvosAdatok.PecsetSzam)
          End If
          If NucleusApp.LoggedInUser.UserLevel = 2 Then
            Panel.SetControlValue("ORVKOD", NucleusApp.LoggedInUser.OrvosInfo.PecsetSzam)
          End If


          Form.Text = patientname

          Dim allergia = GetXMLListFirstItemFormatted(NucleusApp.DBConn.GetDataXML("Root=" & ID & " AND RecordType='Allergiak'"), "GYOGYSZ_ALLERGIAK", "{0}", "Gyógyszerallergiák")
          ' From here on Panel refers to the medication panel, so the control lookups below act on
          ' GYOGYSZERELES, not BETEGFORGNAPLO.
          Panel = Form.FindPanel("GYOGYSZERELES")

          Dim body As DataModel.Kartonok.VizsgalatiLap = Form.Content
          TAJCheckConsole.ShowTAJStatus(body.PersonalData.TAJ, Form, "GYOGYSZERELES")

          ' HideControl is called with False only when the allergy list yields a first item;
          ' otherwise the control is left as the form defined it.
          If allergia <> "" Then Panel.HideControl("_GYOGYSZALLERG", False)
          body.LoadAllGyogyszerLista(Panel.GetControl("_ALL_GYOGYSZEREK"))
          body.LoadAkutGyogyszerLista(Panel.GetControl("_AKT_GYOGYSZ"))

          Panel = Form.FindPanel("DOKUMENTUMOK")
          body.LoadDokumentumok(Panel.GetControl("_DOKUMENTUMOK"), "A vizs")

          ' Initialized runs only after every panel value and list has been loaded.
          Form.Initialized()
          Form.Refresh()

        End If
      End If
      dt.Clear()
      dt.Dispose()

    End If

  End Sub

  ''' <summary>
  ''' Finds every Alkalmassagi karton whose root also has a karton with ExtraID equal to the
  ''' employer ID. For each one it opens the karton, prints the fitness opinion, saves the report
  ''' and closes both forms.
  ''' </summary>
  Friend Sub CreateAllAlkDocs(munkaltato As Long)

    Dim dt As DataTable

    ' The join yields one row per matching K2 record, so DISTINCT keeps each karton only once.
    dt = NucleusApp.DBConn.RunSqlToTable("SELECT DISTINCT K1.RecordID FROM Kartonok K1 INNER JOIN Kartonok K2 ON K1.Root=K2.Root AND K1.Type='Alkalmassagi' AND K2.ExtraID=" & munkaltato.ToString)
    If Not dt Is Nothing Then
      Dim kar As DataRow
      Dim Form As nedForms.nedForm
      Dim ReportForm As Object
      For Each kar In dt.Rows
        ' OpenKarton must run first, because FindForm locates the opened frame by this record ID.
        OpenKarton(CType(kar.Item(0), Long))
        Form = NucleusApp.FormMgr.FindForm(FormManager.FormTypes.FormFrame, CType(kar.Item(0), Long))

        ReportForm = PrintAlkVelemeny(Form)
        ' PrintAlkVelemeny may return something other than a nedReportForm; only a report form is
        ' saved and closed, while the karton form is closed either way.
        If TypeOf (ReportForm) Is nedReportForm Then
          SaveReport(ReportForm)
          ReportForm.Close()
        End If
        Form.Close()
      Next
      dt.Clear()
      dt.Dispose()
    End If

  End Sub

  ''' <summary>
  ''' Fills in missing document type and title, saves the report with an optional document date, and
  ''' then applies report-specific follow-ups.
  ''' </summary>
  Private Sub SaveReport(ReportForm As nedReportForm)

    Dim docdate As Date
    Dim docdt As String = Nothing
    ' Referral panels default their type to Beutaló and their title to the institution name looked
    ' up by KGY_KOD. Single quotes are doubled so the code fits the SQL literal.
    If ReportForm.GetPanelName.StartsWith("Tovabbkuld") Then
      If ReportForm.DocumentType = "" Then ReportForm.DocumentType = "Beutaló"
      If ReportForm.DocumentTitle = "" Then
        ReportForm.DocumentTitle = NucleusApp.DBConn.RunScalarQry("SELECT KGY_NEV FROM INTEZMENYEK WHERE KGY_KOD='" & Replace(ReportForm.GetReportPanel.GetControlValue("KGY_KOD"), "'", "''") & "'")
      End If
      If ReportForm.DocumentTitle = "" Then ReportForm.DocumentTitle = "Beutaló"
    Else

      ' For Alklap reports the document date is the parent record's Created value as yyyy.MM.dd;
      ' for all other reports docdt stays Nothing.
      If ReportForm.ReportName = "Alklap" Then
        ReportForm.SetDocProperties(Nothing, "Alkalmassági", ReportForm.Title)
        docdt = DirectCast(NucleusApp.DBConn.RunScalarQry("SELECT Created FROM Data WHERE ID=" & ReportForm.ParentID.ToString), Date).ToString("yyyy.MM.dd")
      End If

    End If
    ' These general fallbacks apply to any report whose type or title is still empty.
    If ReportForm.DocumentType = "" Then ReportForm.DocumentType = "Egyéb dokumentum"
    If ReportForm.DocumentTitle = "" Then ReportForm.DocumentTitle = ReportForm.Title

    ' The referral list refresh and licence update run only when SaveReportToDB reports success.
    If NucleusApp.SaveReportToDB(ReportForm, docdt) Then

      If ReportForm.GetPanelName.StartsWith("Tovabbkuld") Then
        Dim parentform As nedForms.nedForm = NucleusApp.FormMgr.FindForm(FormManager.FormTypes.FormFrame, ReportForm.ParentID)
        If parentform Is Nothing = False Then
          Dim tovpanel As nedForms.nedFormPanel = parentform.FindPanel("TOVABBKULDESEK")
          If tovpanel Is Nothing = False Then
            ' The parent form is updated only if it is open and has a TOVABBKULDESEK panel.
            tovpanel.PopulateListview("_TOVABBKULDESEK", CreateTovKuldList(ReportForm.ParentID))
          End If
        End If

      End If

      'jogosítvány megújuló
      If ReportForm.ReportName = "JogsiAlkVel" Then
        ' If KOV_VIZSG text does not parse as a date, the licence record is left untouched.
        If Date.TryParse(ReportForm.GetReportElement("KOV_VIZSG").Text, docdate) Then
          Dim dt As DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM Data WHERE RecordType='Jogositv' AND Root=" & ReportForm.RootID.ToString)
          Dim xml As String
          Dim pos As Integer
          ' With no Jogositv record for this patient, one is created with every category False and
          ' an empty ERV_IDO, then read back so the code below handles both cases alike.
          If dt Is Nothing = True Then
            Dim Id As Long = NucleusApp.DBConn.RunSqlAddRecord("Jogositv", 1, docdate.ToString("yyyy.MM.dd"), ReportForm.RootID, 0, "<?xml version=""1.0"" encoding=""utf-8""?><Record JOGSSZAM=""" & ReportForm.GetReportElement("VEZENG").Text & """ A1=""False"" A=""False"" B=""False"" C1=""False"" C=""False"" D1=""False"" D=""False"" BE=""False"" C1E=""False"" CE=""False"" D1E=""False"" DE=""False"" PAV="""" EU_CSOP="""" ERV_IDO="""" />")
            dt = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM Data WHERE ID=" & Id)
          End If

          xml = dt.Rows(0).Item("XML")
          ' Everything from ERV_IDO= onward is replaced with the new date and a closing " />". For
          ' example, the newly created record's ERV_IDO="" becomes ERV_IDO holding docdate in
          ' yyyy.MM.dd form.
          pos = xml.IndexOf("ERV_IDO=")
          If pos > 0 Then
            xml = xml.Substring(0, pos) & "ERV_IDO=""" & docdate.ToString("yyyy.MM.dd") & """ />"
            NucleusApp.DBConn.RunSqlUpdtRecord(CType(dt.Rows(0).Item("ID"), Long), dt.Rows(0).Item("RecordType"), CType(dt.Rows(0).Item("Version"), Integer), docdate.ToString("yyyy.MM.dd"), ReportForm.RootID, CType(dt.Rows(0).Item("Parent"), Long), xml)
            ' A calendar event is added or updated on the expiry date, labelled with the patient's
            ' SzemAdatok RecordKey and type J.
            PraxisCalendar.AddOrUpdateCalendarEvent(docdate, DirectCast(NucleusApp.DBConn.RunScalarQry("SELECT RecordKey From Data WHERE RecordType='SzemAdatok' AND Root=" & ReportForm.RootID.ToString), String) & ", Jogosítvány lejár.", "J", ReportForm.RootID, ReportForm.RootID, 0)
          End If
          dt.Clear()
          dt.Dispose()

        End If
      End If

    End If

  End Sub

  ''' <summary>
  ''' Loads an archived record into a form, one database row per panel.
  ''' </summary>
  Private Sub PopulateArchiveForm(Form As nedForms.nedForm, RecordID As Long, TitleRecKey As String)

    Dim RootID As Long = CLng(NucleusApp.DBConn.RunScalarQry($"SELECT Root FROM ArchiveData WHERE ID={RecordID}"))
    ' A Root of 0 means the archived record is itself the root.
    If RootID = 0 Then RootID = RecordID
    Form.RecID = RecordID
    Dim panel As nedForms.nedFormPanel
    Dim rowvalues As DataRow
    Dim dt As DataTable
    Dim xml As String
    ' The root panel reads live Data by root ID, and TORZSKARTON reads the archived record itself.
    ' Other panels read children of RecordID matched by type and version, plus RecordKey when
    ' Param is set.
    For Each panel In Form.Panels
      If panel.Name = Form.RootPanel Then
        dt = NucleusApp.DBConn.RunSqlToTable($"SELECT * FROM Data WHERE ID={RootID}")
      ElseIf panel.Name = "TORZSKARTON" Then
        dt = NucleusApp.DBConn.RunSqlToTable($"SELECT * FROM ArchiveData WHERE ID={RecordID}")
      ElseIf panel.Param <> "" Then
        dt = NucleusApp.DBConn.RunSqlToTable($"SELECT * FROM ArchiveData WHERE Parent={RecordID} and RecordType='{panel.RecordType}' and Version={panel.RecordVersion} and Recordkey='{panel.Param}'")
      Else
        dt = NucleusApp.DBConn.RunSqlToTable($"SELECT * FROM ArchiveData WHERE Parent={RecordID} and RecordType='{panel.RecordType}' and Version={panel.RecordVersion}")
      End If

      If Not dt Is Nothing Then
        rowvalues = dt.Rows(0)
        ' The form title is taken from the row whose RecordType equals TitleRecKey.
        If TitleRecKey Is Nothing = False AndAlso TitleRecKey = rowvalues("RecordType") Then
          Form.Text = rowvalues("RecordKey")
          Form.Refresh()
        End If
        ' An empty XML column falls back to LargeXML.
        If rowvalues("XML") = "" Then
          xml = rowvalues("LargeXML")
        Else
          xml = rowvalues("XML")
        End If
        panel.PopulatePanel(rowvalues("RecordType"), CInt(rowvalues("Version")), CLng(rowvalues("ID")), rowvalues("RecordKey"), CType(rowvalues("Root"), Long), CType(rowvalues("Parent"), Long), xml)
        rowvalues = Nothing
        dt.Clear()
        dt.Dispose()
      End If
    Next

    Form.Initialized()

  End Sub

  ''' <summary>
  ''' Only acts on an unsaved BETEGFORGNAPLO panel. It lets the user back-date the entry with a
  ''' chosen date and a fixed 08:00 time.
  ''' </summary>
  Private Sub VisszaMenolegesVizsgalat(oPanel As nedForms.nedFormPanel)

    Dim Form As nedForms.nedForm = oPanel.FindForm

    If oPanel.Name = "BETEGFORGNAPLO" And oPanel.RecordID = 0 Then
      Dim dlg As Common.PanelDialog
      Dim oDate As String
      Dim oNaploSzam As String
      dlg = New Common.PanelDialog("Betegnapló visszamenőleges rögzítése", "VisszBetegNaplo", 0, AddressOf CallBack, True, NucleusApp.GUI.KartScale, NucleusApp.GUI.DPIScale)
      If dlg.ShowDialog = DialogResult.OK Then
        Dim dp As nedForms.nedFormPanel = dlg.GetDialogPanel
        oDate = dp.GetControlValue("DATUM")
        ' Characters 0–3, 5–6 and 8–9 are taken, so a DATUM shaped like YYYY.MM.DD becomes
        ' YYYYMMDD for numbering and saving.
        oDate = oDate.Substring(0, 4) & oDate.Substring(5, 2) & oDate.Substring(8, 2)
        oNaploSzam = NewNaploSorszam(oDate)
        If oNaploSzam Is Nothing Then
          MsgBox("A naplósorszám generálása nem sikerült. Az adatok elmentése nem folytatható!", MsgBoxStyle.Exclamation, "Naplósorszám generálási hiba")
        Else
          oPanel.Controls("NAPLOSORSZAM").Text = oNaploSzam
          Form.Text = Form.Text & " : " & dp.GetControlValue("DATUM") & " 08:00"
          oPanel.HideControl("_BT2", True)
          oPanel.SetControlValue("_TIME", "08:00")
          Form.Refresh()
          ' The form is saved with the chosen date rather than today.
          SaveForm(Form, oDate, True)
        End If
      End If
      dlg.Dispose()
    End If

  End Sub

  ''' <summary>
  ''' Returns True when a serial number could not be generated, and the message says saving cannot
  ''' continue; it returns False otherwise.
  ''' </summary>
  Private Function GenerateSerieNums(oForm As nedForms.nedForm, oPanel As nedForms.nedFormPanel) As Boolean

    GenerateSerieNums = False

    If oPanel.Name = "REGISZTER" And oPanel.RecordID = 0 Then
      Dim SerieNum As Integer = NucleusApp.DBConn.GetNewSerieNum("REGISZTERSZAM")
      If SerieNum = 0 Then
        MsgBox("A regiszterszám generálása nem sikerült. Az adatok elmentése nem folytatható!", MsgBoxStyle.Exclamation, "Regiszterszám generálási hiba")
        GenerateSerieNums = True
      Else
        ' The number is zero-padded to five characters, so 42 becomes 00042.
        oPanel.Controls("REGISZTERSZAM").Text = Right("00000" & SerieNum, 5)
      End If
    End If
    If oPanel.Name = "BETEGFORGNAPLO" And oPanel.RecordID = 0 Then
      ' Unlike the back-dated path, the journal number is requested with no date.
      Dim oNaploSzam As String = NewNaploSorszam()
      If oNaploSzam Is Nothing Then
        MsgBox("A naplósorszám generálása nem sikerült. Az adatok elmentése nem folytatható!", MsgBoxStyle.Exclamation, "Naplósorszám generálási hiba")
        GenerateSerieNums = True
      Else
        oPanel.Controls("NAPLOSORSZAM").Text = oNaploSzam
        oForm.Text = oForm.Text & " : " & Now.ToString("yyyy.MM.dd HH:mm")
        oPanel.SetControlValue("_TIME", Now.ToString("HH:mm"))
        oForm.Refresh()
      End If
      ' _BT2 is hidden whether or not the journal number was generated.
      oPanel.HideControl("_BT2", True)

    End If

  End Function

End Class
