' Reacts to form, report and menu actions for the patient and employer record cards. At startup it
' checks for program updates and the database version. Other methods archive a master card, change
' a TAJ number, toggle statuses, and open cards, reports and documents. Most handlers take a panel
' or form, reach its nedForm through FindForm, and then read or write named panels such as
' REGISZTER, GOMBOK or BETEGFORGNAPLO. Database work goes through NucleusApp.DBConn with
' concatenated SQL, where text values are quoted with single quotes doubled. Opened reports are
' filled from CollectFormData and registered with NucleusApp.FormMgr.
Imports telroZo.Nucleus
Imports telroZo.Nucleus.EESZT
Imports telroZo.Nucleus.nedRecept
Imports System.Windows.Forms
Imports System.IO
Imports System.Reflection
Imports telroZo.Common.nedForms
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.Common.DataModel.KKK
Imports telroZo.Nucleus.Common.DataModel.Kartonok
Imports telroZo.Common.nedReports
Imports System.Collections.Generic

Partial Public Class NucleusCO

#Region "Kartonok"

#Region "Controlled event reactions"
  ''' <summary>
  ''' The sender must be an RTFDocument. The control words it lists are resolved by CollectFormData
  ''' against the document's report panel, title and record, root and parent IDs. The values are
  ''' then written back in the same order, so replacement relies on both arrays matching by
  ''' position.
  ''' </summary>
  Private Sub RtfSablonCallBack(sender As Object, e As EventArgs)
    Dim doc As RTFDocument = CType(sender, RTFDocument)
    Dim CtrlTags As List(Of String) = doc.GetControlWords()
    Dim Values() As String = CollectFormData(doc.GetReportPanel, CtrlTags, doc.Title, doc.RecordID, doc.RootID, doc.ParentID)
    doc.ReplaceControlWords(CtrlTags, Values)
  End Sub
#End Region

#Region " Nucleus MD Related"
  Private Sub AutUpdateStarter()
    ' Makes two checks against the same update manifest: first the program itself, using its
    ' version and the part of the config file name before the first dot, then the shared libraries
    ' using commonBinVersion. Either positive result calls JumpOut with MainMenu.
    If AutoUpdate.CheckForUpdate(My.Resources.WebResources & "Update/Nucleus.MD.update.xml", "Nucleus MD (CO)", My.Application.Info.Version.ToString, "C", NucleusApp.AppConfigFile.Split("."c)(0)) Then NucleusApplication.JumpOut(MainMenu)
    If AutoUpdate.CheckForUpdate(My.Resources.WebResources & "Update/Nucleus.MD.update.xml", "Nucleus közös könyvtárak", commonBinVersion, Nothing, Nothing) Then NucleusApplication.JumpOut(MainMenu)

  End Sub

  Private Sub CheckDBVer()
    ' The stored DBVersion becomes NucleusApp.DBVersion, and the comparisons below use it against
    ' the ExpectedDBVersion resource.
    NucleusApp.DBVersion = CType(NucleusApp.DBConn.RunScalarQry("SELECT ConfigString From Config WHERE ConfigPar='DBVersion'"), String)
    Dim MinSWVersion As String = CType(NucleusApp.DBConn.RunScalarQry("SELECT ConfigString From Config WHERE ConfigPar='MinSWVersion'"), String)
    If MinSWVersion Is Nothing Then
      NucleusApp.DBConn.RunSqlCmd("INSERT Into Config (ConfigPar, ConfigString) Values ('MinSWVersion','1.0.5.0')")
      MinSWVersion = "1.0.5.0"
    End If
    ' On any mismatch the DBUpdater dialog runs the command script embedded as a manifest
    ' resource, and its return value becomes the new DBVersion. An empty return calls JumpOut.
    If NucleusApp.DBVersion <> My.Resources.ExpectedDBVersion Then
      Dim updater As New telroZo.Nucleus.Common.DBUpdater
      Dim thisExe As Assembly = System.Reflection.Assembly.GetExecutingAssembly()
      Using SR As New StreamReader(thisExe.GetManifestResourceStream("Nucleus.CO_DBUpdateCommands.txt"))
        NucleusApp.DBVersion = updater.ShowDialog(SR)
      End Using
      updater.Dispose()
      If NucleusApp.DBVersion = "" Then NucleusApplication.JumpOut(MainMenu)
    End If
    ' Checked again because the updater may return a version that still differs from the expected
    ' one.
    If NucleusApp.DBVersion <> My.Resources.ExpectedDBVersion Then
      ' A CompareVersions result of -1 here is reported as a fault in the last update and stops
      ' the program. Any other result is handled as a database newer than this program expects.
      If AutoUpdate.CompareVersions(My.Resources.ExpectedDBVersion, NucleusApp.DBVersion) = -1 Then
        MsgBox("Az adatbázis verziószáma eltér a program által elvárt adatbázis verziótól." & vbCrLf & "Valószínűleg hiba történt a legutóbbi frissítés közben." & vbCrLf & _
"Kérjük vegye fel a kapcsolatot a telroZo Services Kft. Ügyfélszolálatával!", MsgBoxStyle.Critical, "Adatbázis verzió eltérés")
        NucleusApplication.JumpOut(MainMenu)
      Else
        ' With a newer database, the running program version is compared with MinSWVersion. A
        ' result of -1 means this program may not use the database and stops. Otherwise the user
        ' is only warned and start-up goes on.
        If AutoUpdate.CompareVersions(MinSWVersion, My.Application.Info.Version.ToString) = -1 Then
          MsgBox("Az adatbázis verziószáma újabb mint a program által megkívánt adatbázis verzió!" & vbCrLf & "Valószínűleg ezen a gépen egy vagy több programfrissítés még nem történt meg." & vbCrLf _
                 & "A minimum szükséges szoftververzió: " & MinSWVersion & vbCrLf & "Ezzel a verzióval az adatbázis nem használható, kérjük pótolja a szükséges frissítéseket!", MsgBoxStyle.Critical, "Adatbázis verzió eltérés")
          NucleusApplication.JumpOut(MainMenu)
        Else
          MsgBox("Az adatbázis verziószáma újabb mint a program által ismert adatbázis verzió!" & vbCrLf & "Valószínűleg ezen a gépen egy vagy több programfrissítés még nem történt meg." & vbCrLf & _
"Kérjük minnél előbb pótolja a hiányzó frissítéseket!", MsgBoxStyle.Critical, "Adatbázis verzió eltérés")
        End If
      End If
    End If
    ' Reached on every branch above that does not call JumpOut, including the newer-database
    ' warning.
    NucleusApp.DBConn.Connect(True, Nothing)
  End Sub

#End Region

#Region "Munkáltató işmétlődő kénysegleteinek cinkelése"
  ''' <summary>
  ''' Keeps the chosen employer's ID and name in the class fields and shows the name on the main
  ''' menu.
  ''' </summary>
  Friend Sub SetActiveMunkaltato(ID As Long, Name As String)
    ActiveMunkaltatoID = ID
    ActiveMunkaltatoName = Name

    MainMenu.SetActiveMunk(Name)
  End Sub
#End Region

#Region "Műveletek a kartonon"
#Region "Kijelentkeztetés"
  ''' <summary>
  ''' Drops the leading underscore from the two logout controls on the REGISZTER panel before
  ''' ShowAll. The FindPanel result is used unchecked, so the form is expected to have that panel.
  ''' </summary>
  Private Sub Kijelentkezes(nPanel As nedFormPanel)
    Dim tForm As nedForm = CType(nPanel.FindForm, nedForm)
    If tForm IsNot Nothing Then
      Dim RPanel As nedFormPanel = tForm.FindPanel("REGISZTER")
      RPanel.RenameControl("_KIJELENT_IDO", "KIJELENT_IDO")
      RPanel.RenameControl("_KIJELENT_JC", "KIJELENT_JC")
      RPanel.ShowAll()
    End If

  End Sub
#End Region

#Region "Karton megújítása"
  Private Sub KartonMegujitas(oForm As nedForm)
    ' Only a Yes answer archives, with messages shown and today's date in yyyy.MM.dd form as the
    ' document date.
    If MsgBox("Biztos, hogy arhíválni akarja ezt a törzslapot?", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
      ArchiveKarton(oForm.RecID, True, Today.ToString("yyyy.MM.dd"))
    End If
  End Sub

  ''' <summary>
  ''' Karton "megújítása" az archívumba való mozgatással
  ''' </summary>
  ''' <param name="RecordID">A törzslap azonosítója</param>
  ''' <param name="showMsg">Jelezze-e a modul, hogy létrejött a megújítás</param>
  ''' <param name="modDate">A mezőbe beírandó dátum értéke</param>
  Friend Sub ArchiveKarton(RecordID As Long, showMsg As Boolean, modDate As String)
    ' Nothing from RunSqlToTable means the record could not be read, which leads to the Else
    ' branch with no transaction started.
    Dim iDT As DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM Data WHERE ID=" & RecordID)
    Dim Root, Parent As Long
    Dim ID As Long
    Dim Errs As Boolean = False
    If iDT IsNot Nothing Then
      ' From here every exit either rolls back or commits.
      NucleusApp.DBConn.BeginTransaction()
      ' Rows(0) exists here: a missing record gives Nothing (RunSqlToTable) and is refused by the
      ' Else below.
      Root = CType(iDT.Rows(0).Item("Root"), Long)
      ID = CType(iDT.Rows(0).Item("ID"), Long)
      ' Copies the card's own row into the archive with parent 0. The returned ID becomes Parent
      ' for the related rows and the FormDataRecID of the document entry, and a value of 0 or less
      ' counts as failure.
      Parent = NucleusApp.DBConn.RunSqlAddArchiveRecord(CType(iDT.Rows(0).Item("RecordType"), String), CType(iDT.Rows(0).Item("Version"), Integer), CType(iDT.Rows(0).Item("RecordKey"), String), CType(iDT.Rows(0).Item("Root"), Long), 0, CType(iDT.Rows(0).Item("XML"), String))
      iDT.Clear()
      iDT.Dispose()
      If Parent > 0 Then
        Dim CopyParent As Long = Parent
        ' Copies every Data row with the same Root whose RecordType is a resource with bit 4 set
        ' in Status. For example, Status 5 (binary 101) qualifies and Status 3 (binary 011) does
        ' not. Each copy is stamped with today's date.
        If Not NucleusApp.DBConn.RunSqlCmd("INSERT INTO ArchiveData (RecordType,Version,RecordKey,Root,Parent,[XML],LargeXML,Archived) " & _
                                           "(SELECT RecordType,Version,RecordKey,Root," & CopyParent & ",[XML],LargeXML, '" & Today.ToString("yyyy.MM.dd") & "' " & _
                                           "FROM Data WHERE Root=" & Root & " AND RecordType in (SELECT ResourceName FROM Resources WHERE Status & 4 = 4))") Then Errs = True
      Else
        Errs = True
      End If
    Else
      If showMsg Then
        MsgBox("A törzslap arhíválása során hiba történt!", MsgBoxStyle.Critical, "Törzslap arhíválási hiba")
      End If
      Exit Sub
    End If

    ' Any failure undoes both the archive record and the copied rows.
    If Errs Then
      NucleusApp.DBConn.RollbackTransaction()
      If showMsg Then
        MsgBox("A törzslap arhíválása során hiba történt!", MsgBoxStyle.Critical, "Törzslap arhíválási hiba")
      End If
      Exit Sub
    End If

    ' The commit happens before the document entry, so the Dokumentumok insert below is outside
    ' the transaction.
    NucleusApp.DBConn.CommitTransaction()
    Dim DocTitle As String = "Arhív törzskarton (" & modDate & ")"
    Dim DocType As String = CType(NucleusApp.DBConn.RunScalarQry("SELECT Type FROM Kartonok WHERE RecordID=" & RecordID), String)
    ' Lists the archive as a document: ReportName is the card's Kartonok Type, DocType is 'Arhív
    ' karton', FormDataRecID points to the archive record, and both timestamps take modDate.
    NucleusApp.DBConn.RunSqlCmdID("INSERT INTO Dokumentumok (Root, Parent, ReportName, ReportVersion, DocType, Description, ReportRecordID, FormDataRecID, ArchiveFile, Status, Created, LastUpdated) " & _
                                  "VALUES(" & Root & ",0, '" & Replace(DocType, "'", "''") & "', 0, 'Arhív karton', '" & Replace(DocTitle, "'", "''") & "',0," & Parent & ", null, 0,'" & Replace(modDate, "'", "''") & "','" & Replace(modDate, "'", "''") & "')")
    If showMsg Then
      MsgBox("A törzslap régi verziója sikeresen arhíválásra került!", MsgBoxStyle.Information, "Karton arhíválás")
    End If

  End Sub
#End Region

#Region "TA-j számschéz kapcsolódó karton és személyazonosság kezelése"
  Private Sub TAJChange(tForm As nedForm, MTB As telroZo.Common.nedForms.Controls.nedTextInput)

    ' Only forms whose root panel is REGISZTER offer the TAJ change. The dialog is disposed
    ' whatever the answer.
    If tForm.RootPanel = "REGISZTER" Then
      Dim tDialog As New PanelDialog("TAJ szám megváltoztatása", "TAJChange", 0, AddressOf CallBack, True, NucleusApp.GUI.KartScale, NucleusApp.GUI.DPIScale)
      If tDialog.ShowDialog() = DialogResult.OK Then
        Dim NewTAJ As String = tDialog.GetDialogPanel.GetControlValue("TAJSZAM")
        ' Accepts only a value that differs from the current one, is 11 characters long like "000
        ' 000 000" but not that all-zero value, and does not start with 8, 7 or 6.
        If (MTB.Text <> NewTAJ AndAlso NewTAJ.Length = 11 AndAlso NewTAJ <> "000 000 000") AndAlso NewTAJ(0) <> "8" AndAlso NewTAJ(0) <> "7" AndAlso NewTAJ(0) <> "6" Then
          ' A TAJ already in the TAJ table needs confirmation, because UpdateTAJ is told to link
          ' the cards when exists is True.
          Dim exists As Boolean = NucleusApp.DBConn.RunScalarQry("SELECT Root FROM TAJ WHERE TAJ='" & Replace(NewTAJ, "'", "''") & "'") IsNot Nothing
          If Not exists OrElse NucleusApplication.ShowYesNoQuestion("TAJ csere", "A megadott TAJ szám már szerepel az adatbázisban.<br/>Biztos, hogy a megadott TAJ helyes, és a kartonokat összekapcsolja?", tForm) Then
            Person.UpdateTAJ(tForm.FindPanel("REGISZTER").RecordID, NewTAJ, exists)
            MTB.Text = NewTAJ
            ' The SZEMADAT panel is saved after the text box shows the new number, so it stores
            ' the updated value.
            tForm.FindPanel("SZEMADAT").SavePanel()
          End If
        End If
      End If
      tDialog.Dispose()
    End If

  End Sub
#End Region

#Region " Személy státuszának váltása " ' Aktív/Passzív Munkavállaló

  Private Sub ChangeStatus(nPanel As nedFormPanel)
    Dim tForm As nedForm = CType(nPanel.FindForm, nedForm)
    If tForm IsNot Nothing Then
      Dim RPanel As nedFormPanel = tForm.FindPanel("REGISZTER")
      Dim Sttz As String = RPanel.GetControlValue("STATUSZ")
      ' Toggles between the two worker labels. Any other value is left unchanged.
      If Sttz = "Aktív dolgozó" Then
        RPanel.SetControlValue("STATUSZ", "Passzív dolgozó")
      ElseIf Sttz = "Passzív dolgozó" Then
        RPanel.SetControlValue("STATUSZ", "Aktív dolgozó")
      End If
    End If
  End Sub
#End Region

#Region "Munkáltató státuszának váltása"
  ''' <summary>
  ''' RecID is the form's ExtraID and is used as the Kartonok RecordID when writing the status.
  ''' </summary>
  Private Sub ChangeMTStatus(nPanel As nedFormPanel)
    Dim tForm As nedForm = CType(nPanel.FindForm, nedForm)
    Dim RecID As Long = tForm.ExtraID
    If tForm IsNot Nothing Then
      Dim RPanel As nedFormPanel = tForm.FindPanel("GOMBOK")
      ' Only the exact label "Aktív munkáltató" switches to inactive (Status 1). Any other value,
      ' including an empty one, becomes active (Status 0).
      If RPanel.GetControlValue("STATUSZ") = "Aktív munkáltató" Then
        RPanel.SetControlValue("STATUSZ", "Inaktív munkáltató")
        NucleusApp.DBConn.RunSqlCmd("UPDATE Kartonok SET Status=1 WHERE RecordID=" & RecID.ToString)
      Else
        RPanel.SetControlValue("STATUSZ", "Aktív munkáltató")
        NucleusApp.DBConn.RunSqlCmd("UPDATE Kartonok SET Status=0 WHERE RecordID=" & RecID.ToString)
      End If
    End If
  End Sub
#End Region

#End Region

  Friend Sub OpenVizsgalat(ROOTID As Long, DATUM As String)
    ' Opens only when GetVizsgId returns a positive ID.
    Dim VizsgalatID As Long = VizsgalatiLap.GetVizsgId(ROOTID, DATUM)
    If VizsgalatID > 0 Then OpenKarton(VizsgalatID)
  End Sub

  Friend Sub OpenTorzsKartonByRoot(ROOTID As Long)
    Dim TorzsKartonID As Long = GetTorzsKartonIDbyRoot(ROOTID)
    If TorzsKartonID > 0 Then OpenKarton(TorzsKartonID)
  End Sub

  ''' <summary>
  ''' Returns 0 for a root of 0 or less, and also when no row matches, since CLng turns Nothing into
  ''' 0. Callers treat 0 as not found.
  ''' </summary>
  Friend Function GetTorzsKartonIDbyRoot(ROOTID As Long) As Long
    Dim TorzslapID As Long
    If ROOTID > 0 Then
      ' Matches cards whose Type starts with Törzskarton or equals AmbulansBetegKarton.
      TorzslapID = CLng(NucleusApp.DBConn.RunScalarQry("SELECT RecordID FROM Kartonok WHERE ROOT=" & ROOTID & " AND (Type like 'Törzskarton%' OR Type = 'AmbulansBetegKarton')"))
    End If
    Return TorzslapID
  End Function
#End Region

#Region "Dokumentumok létrehozása"
  Friend Function NewReport(sender As Object, RName As String, RVersion As Integer, VizsglapNeeded As Boolean, ReportTitle As String) As nedReportForm

    Dim RLoadID As Long
    Dim RParentID As Long
    Dim RepName As String = RName
    Dim RepVersion As Integer = RVersion

    Dim newRep As nedReportForm = Nothing

    ' A Long sender is taken as the load ID itself, with no parent. Otherwise the sender is a form
    ' or a panel on one.
    If TypeOf sender Is Long Then
      'Ha közvetlenül hívják a ID-t adják át az az eleme
      RLoadID = CType(sender, Long)
      RParentID = 0
    Else
      Dim tForm As nedForm
      If TypeOf sender Is nedForm Then
        tForm = CType(sender, nedForm)
      Else
        tForm = CType(CType(sender, nedFormPanel).FindForm, nedForm)
      End If

      ' If the BETEGFORGNAPLO panel is missing, the Else branch runs even when an exam sheet was
      ' requested, so the report loads without a parent.
      If VizsglapNeeded AndAlso tForm.FindPanel("BETEGFORGNAPLO") IsNot Nothing Then
        ' Ha kell a vizsgálatlap,akkor ik előkeressük
        Dim vPanel As nedFormPanel = tForm.FindPanel("BETEGFORGNAPLO")
        If (vPanel IsNot Nothing) Then
          ' The exam sheet must already be saved, because its record ID becomes the report's
          ' parent.
          If vPanel.RecordID > 0 Then
            RLoadID = tForm.ExtraID
            RParentID = vPanel.RecordID
          Else
            NucleusApplication.ShowWarrning("Dokumentum írása", "A dokumentum készítése előtt a vizsgálati lapot el kell menteni!", tForm)
            Return Nothing
          End If
        End If
      Else
        'Ha nem kell vizsgálatlap mindegy melyik panelről van szó!
        RLoadID = tForm.ExtraID
        RParentID = 0
      End If

    End If
    ' Version 0 means the highest version among the active (Status>0) nedReport resources of that
    ' name, or 0 when there are none.
    If RepVersion = 0 Then RepVersion = CInt(NucleusApp.DBConn.RunScalarQry(String.Format("SELECT Coalesce(Max(Version),0) FROM Resources WHERE ResourceType='nedReport' AND ResourceName='{0}' and Status>0", Replace(RepName, "'", "''"))))

    ' A version of -1 skips launching, so the function returns Nothing.
    If RepVersion <> -1 Then
      newRep = NucleusApp.LaunchReport(RepName, RepVersion, RLoadID, RParentID, ReportTitle, NucleusApp.GlobalOptions.AutoSave)
    End If

    If newRep IsNot Nothing Then
      If RName = "OrvIgaz_F1" Then
        Dim lstSablonok As List(Of String) = NucleusApp.DBConn.RunSqlToList("SELECT Code FROM Lists WHERE Name='RTFSablonokI'")
        If lstSablonok.Count > 0 Then
          ' The dialog's 1-based choice becomes a list index. For example, a result of 2 picks
          ' lstSablonok(1), and a result of 0 or less leaves the text alone.
          Dim SzSzam As Integer = New telroZo.Nucleus.Common.ValasztasDlg().ShowDialog("Igazolás sablonok", NucleusApp.GUI.DPIScale, lstSablonok.ToArray) - 1
          If SzSzam > -1 Then
            Dim RtbxSzoveg As nedRichTextBoxCtlr = CType(newRep.GetReportElement("Szöveg"), nedRichTextBoxCtlr)
            RtbxSzoveg.Rtf = CType(NucleusApp.DBConn.RunScalarQry(String.Format("SELECT Value FROM Lists WHERE Name='RTFSablonokI' AND Code='{0}'", Replace(lstSablonok(SzSzam), "'", "''"))), String)
            ' Template fields in the inserted text are registered before CollectFormData runs
            ' below, so they are filled as well.
            newRep.UpdateFormFields(RtbxSzoveg.Text)
          End If
        End If

      End If

      Dim repData() As String = CollectFormData(newRep.GetReportPanel, newRep.GetFormFields, newRep.Title, newRep.RecordID, newRep.RootID, newRep.ParentID)
      If repData IsNot Nothing Then newRep.PopulateFormFields(repData)
      newRep.Show()
      NucleusApp.FormMgr.Add(newRep)
      ' The expiry dates are set after Show, reading elements of the displayed report.
      If RName = "JogsiAlkVel" Then NucleusApplication.SetJogsiErvDate(newRep, newRep.GetReportElement("EUCSOP").Text)
      If RName = "HajoAlkVel" Then SetHajosErvDate(newRep)
    End If
    Return newRep

  End Function

  ''' <summary>
  ''' The age from the patient's date of birth sets the next exam date. Under 40 it is 10 years,
  ''' under 60 it is 5, under 70 it is 3, and otherwise 2. For example, a patient aged 45 gets today
  ''' plus 5 years.
  ''' </summary>
  Private Sub SetHajosErvDate(tReport As nedReportForm)
    Dim ErvDateTB As TextBox = CType(tReport.GetReportElement("KOV_VIZSG"), TextBox)
    Dim Kor As Integer = Person.CalcEletkor(Person.GetDOB(tReport.RootID), DateIntervals.Year)
    Dim ErvEloir As Date = Today
    If Kor < 40 Then
      ErvEloir = ErvEloir.AddYears(10)
    ElseIf Kor < 60 Then
      ErvEloir = ErvEloir.AddYears(5)
    ElseIf Kor < 70 Then
      ErvEloir = ErvEloir.AddYears(3)
    Else
      ErvEloir = ErvEloir.AddYears(2)
    End If

    ErvDateTB.Text = ErvEloir.ToString("yyyy.MM.dd")
  End Sub

#Region "Hibás receptek bejelölése"
  Private Sub MarkWrongRecepts(oPanel As nedFormPanel)
    Dim tForm As nedForm = CType(oPanel.FindForm, nedForm)
    ' The form's Content must be a VizsgalatiLap. Both medication lists are refreshed after the
    ' dialog closes, whatever its result.
    Dim tDialog As New MarkWrong(tForm.RecID, True)
    tDialog.ShowDialog()
    tDialog.Dispose()
    UpdateAllGyogyszerList(CType(tForm.Content, VizsgalatiLap), tForm.RecID)
    UpdateAkutGyogyszerList(CType(tForm.Content, VizsgalatiLap))

  End Sub
#End Region

#Region "eEüzenet panel indítása"
  Private Sub OpenEmedWorksDialog(Optional name As String = "Btn")
    ' Keeps a single window. An existing one is restored and brought to the front, and its name
    ' argument is ignored.
    If Not NucleusApp.AppForms.EMedworksKomm Is Nothing Then
      NucleusApp.AppForms.EMedworksKomm.WindowState = FormWindowState.Normal
      NucleusApp.AppForms.EMedworksKomm.BringToFront()
    Else

      ' The default name "Btn" and "EMEDW" both open the window with no name. Any other value is
      ' passed on.
      If name = "Btn" OrElse name = "EMEDW" Then
        NucleusApp.AppForms.EMedworksKomm = New MedworksComm(Nothing, Nothing)
      Else
        NucleusApp.AppForms.EMedworksKomm = New MedworksComm(name, Nothing)
      End If
      AddHandler NucleusApp.AppForms.EMedworksKomm.SearchForPatient, AddressOf NucleusApp.PatientSearch
      AddHandler NucleusApp.AppForms.EMedworksKomm.FormClosed, AddressOf EMedworksCommW_Closed
      NucleusApp.AppForms.EMedworksKomm.Show()
    End If

  End Sub
#End Region

#Region "Dokumentum megjelenítése"
  Friend Function OpenDocument(caller As Control, ID As Long, NewParentID As Long) As Boolean
    ' Takes one of three routes. A non-null ReportRecordID opens a report or a card. A null one
    ' with an EETD link and no archive file loads the e-health document. Everything else goes to
    ' GetDocument.
    Dim reportRecordID As Object = NucleusApp.DBConn.RunScalarQry("SELECT ReportRecordID FROM Dokumentumok WHERE ID=" & ID)
    If Not IsDBNull(reportRecordID) Then
      ' When no row exists, the query gives Nothing, which is not DBNull, and converts to 0. That
      ' leads to OpenKarton with the negated document ID.
      If Convert.ToInt64(reportRecordID) > 0 Then
        Dim rForm As nedReportForm = Nothing
        Dim tForm As Object = NucleusApp.OpenReport(ID, NewParentID, NucleusApp.GlobalOptions.AutoSave)
        If TypeOf tForm Is nedReportForm Then rForm = CType(tForm, nedReportForm)

        If rForm IsNot Nothing Then
          Dim repData() As String = CollectFormData(rForm.GetReportPanel, rForm.GetFormFields, rForm.Title, rForm.RecordID, rForm.RootID, rForm.ParentID)
          If repData IsNot Nothing Then rForm.PopulateFormFields(repData)
        End If
        Return True
      Else
        Return OpenKarton(-1 * ID)
      End If
    End If
    ' Joins only EETD rows of type 'EG' whose REF is this document.
    Dim iRow() As Object = NucleusApp.DBConn.RunSqlToRow("SELECT ArchiveFile,EID,EVS,ID FROM Dokumentumok D INNER JOIN EETD E ON E.ETY = 'EG' AND E.REF = D.ID AND D.ID =" & ID.ToString)
    ' A null ArchiveFile with a known EID means the content is fetched by GeteHrDoc using the
    ' document ID, EID and EVS.
    If Not iRow Is Nothing AndAlso IsDBNull(iRow(0)) AndAlso Not IsDBNull(iRow(1)) Then
      GeteHrDoc(caller, CLng(iRow(3)), CType(iRow(1), String), CLng(iRow(2)))
      Return True
    End If
    Return NucleusApplication.GetDocument(ID, True, Nothing)
  End Function
#End Region

  Private Sub UpdateGyogyszerLists(oPanel As nedFormPanel)
    Dim tForm As nedForm = CType(oPanel.FindForm, nedForm)
    ' Performs the same refresh MarkWrongRecepts does after its dialog.
    UpdateAllGyogyszerList(CType(tForm.Content, VizsgalatiLap), tForm.RecID)
    UpdateAkutGyogyszerList(CType(tForm.Content, VizsgalatiLap))
  End Sub

  Private Sub SaveDoc(doc As RTFDocument)

    ' Documents tied to a panel must pass CheckPanel before anything is saved. Documents without a
    ' panel name skip this check and the referral branch.
    If doc.GetPanelName <> "" AndAlso Not doc.CheckPanel Then
      MsgBox("A dokumentumhoz nincs minden kötelező adat megadva ezért nem lehet elmenteni" & vbCrLf & "Pótolja a hiányzó adatokat, és próbálja újra!", MsgBoxStyle.Exclamation, "Hiányos kitöltés")
      Exit Sub
    End If

    If doc.GetPanelName.StartsWith("Tovabbkuld") Then
      If doc.DocumentType = "" Then doc.DocumentType = "Beutaló"
      ' An empty or default referral title is replaced by the institution name looked up from the
      ' panel's KGY_KOD.
      If doc.DocumentTitle = "" OrElse doc.DocumentTitle = "Orvosi beutaló" Then doc.DocumentTitle = CType(NucleusApp.DBConn.RunScalarQry("SELECT KGY_NEV FROM INTEZMENYEK WHERE KGY_KOD='" & Replace(doc.GetReportPanel().GetControlValue("KGY_KOD"), "'", "''") & "'"), String)
    End If

    If doc.DocumentType = "" Then doc.DocumentType = "Egyéb dokumentum"
    If doc.DocumentTitle = "" Then doc.DocumentTitle = doc.Title


    ' After a referral saves, its parent exam sheet is looked up among the open forms by ParentID.
    ' If it is open, the BNO code may be added to its diagnoses and its referral list is reloaded.
    If NucleusApp.SaveRTFDocToDB(doc, Nothing) AndAlso doc.GetPanelName.StartsWith("Tovabbkuld") Then
      Dim vLapForm As nedForm = CType(NucleusApp.FormMgr.FindForm(FormManager.FormTypes.VIZSGLAPFORM, doc.ParentID), nedForm)

      If vLapForm IsNot Nothing Then
        If NucleusApp.GlobalOptions.AutAddBno Then NucleusApplication.AddBNOToDiagList(vLapForm, doc.GetReportPanel.GetControlValue("BNO"), Nothing)
        Dim tLap As VizsgalatiLap = CType(vLapForm.Content, VizsgalatiLap)
        tLap.LoadTovkuldLista(Nothing)
      End If

    End If
  End Sub

#End Region


End Class
