' Saves a multi-panel record form and keeps the card table (Kartonok) in step with it. SaveForm
' may first ask the user to confirm a duplicate TAJ number and generate serial numbers. It then
' saves the root panel, then the other panels in an order that gives each one its parent's ID.
' Next it inserts or updates the card row chosen by the root panel's name, and for suitability
' cards it pushes the new expiry onto the person's base card and calendar. NewRtfDoc opens an RTF
' document under the right root and parent, and the remaining helpers refresh open base-card
' views, pick codes and refill a job-title panel.
Option Explicit On
Imports System.Linq
Imports System.Data.SqlClient
Imports DevComponents.DotNetBar
Imports System.Collections.Generic
Imports DevComponents.DotNetBar.Rendering
Imports telroZo.Nucleus.Common
Imports telroZo.Common.nedForms
Imports telroZo.Common
Imports telroZo.Nucleus.EESZT

Partial Public Class NucleusCO

    ''' <summary> Save form. </summary>
    ''' <param name="oForm"> Target form. </param>
    ''' <param name="Todate">Visszadátum</param>
    Private Sub SaveForm(ByVal oForm As nedForm, Todate As String, SkipSerieGeneration As Boolean)

        Dim ePanel As nedFormPanel
        Dim oPanel As nedFormPanel
        Dim iterPanel As nedFormPanel
        Dim iType As String
        Dim iDate As String
        Dim skipDiagAndDelete As Boolean = False
        Dim oFVar As Object
        Dim TorzsID As Long = 0
        ' selfRoot ends up as the RecordID of the card row written to Kartonok, while kRID is the
        ' ID that row's ROOT points at.
        Dim selfRoot = 0L
        Dim kRID = 0L
        Dim eesztKarton As Boolean = False
        Dim beutegRoot = 0L

        ' The root panel is saved first, and its record ID becomes kRID, the root for every new
        ' top-level panel below.
        ePanel = oForm.FindPanel(oForm.RootPanel)

        If oForm.Text = "Új dolgozó" And Not skipDiagAndDelete Then
            ' A new-worker form checks whether the entered TAJ number already has a root record;
            ' single quotes are doubled so the value can sit inside the SQL literal.
            Dim oRoot As Object = NucleusApp.DBConn.RunScalarQry("SELECT ROOT FROM TAJ WHERE TAJ='" & If(oForm.GetControlValue("SZEMADAT", "TAJSZAM"), "").Replace("'", "''") & "'")
            If oRoot IsNot Nothing Then
                ' An empty KIJELENT_JC attribute on the existing record selects the "still active"
                ' question, otherwise the "checked out" one; a No answer leaves before anything is
                ' saved.
                If String.IsNullOrEmpty(XmlFunctions.GetXMLAttribute(NucleusApp.DBConn.GetDataXML("ID=" & CStr(oRoot)), "KIJELENT_JC")) Then
                    If Not telroZo.Nucleus.NucleusApplication.ShowYesNoQuestion("TAJ már létezik", "A megadott TAJ szám aktívan szerepel az adatbázisban! Biztos, hogy rögzíti az új jogviszonyt?", oForm) Then Exit Sub
                Else
                    If Not telroZo.Nucleus.NucleusApplication.ShowYesNoQuestion("TAJ már létezik", "A megadott TAJ szám tulajdonosa már szerepel az adatbázisban kijelentkezett státusszal. Biztos, hogy újra bejelentkezteti a dolgozót?", oForm) Then Exit Sub
                End If

            End If
        End If

        ' Serial numbers are generated only for a record not yet in the database. A True
        ' result (no number could be made) stops the save here, before anything is written.
        If (Not SkipSerieGeneration) And (ePanel.RecordID = 0) Then
            skipDiagAndDelete = GenerateSerieNums(oForm, ePanel)
            If skipDiagAndDelete Then Exit Sub
        End If


        ' For an already saved register record with a checkout time filled in, the status text is
        ' set and the worker's base cards are closed.
        If ePanel.Name = "REGISZTER" And ePanel.RecordID > 0 Then
            Dim kij As String = ePanel.GetControlValue("KIJELENT_IDO")
            If (kij <> "") Then
                ePanel.SetControlValue("STATUSZ", "Kijelentett dolgozó")
                ' A value shaped yyyy.MM.dd keeps characters 1-4, 6-7 and 9-10, dropping the
                ' separators at positions 5 and 8, which gives yyyyMMdd.
                kij = Mid(kij, 1, 4) & Mid(kij, 6, 2) & Mid(kij, 9, 2)
                ' OR-ing with 10 (binary 1010) sets bits 2 and 8 of Status and leaves its other
                ' bits as they were.
                NucleusApp.DBConn.RunSqlCmd("UPDATE Kartonok SET DateClose ='" & kij.Replace("'", "''") & "', Status = Status | 10 WHERE Type Like 'Törzskarton%' AND ROOT=" & ePanel.RecordID)
            End If

        End If

        oForm.Content?.RootPanelChanged(False)


        If Not skipDiagAndDelete Then


            Dim bMoreJobs As Boolean = True

            ' A shallow copy of the panel list, so removing panels as they are saved does not
            ' touch the form's own collection.
            Dim pl As ArrayList = CType(oForm.Panels.Clone, ArrayList)
            ' Root and parent 0 are passed for the root panel; the returned ID is the root for the
            ' rest of the save.
            kRID = NucleusApp.SavePanelToDB(ePanel, 0, 0)
            ' When a back-date other than today is given, the record's creation time is set to
            ' that day at 08:00.
            If Todate IsNot Nothing Then
                If Todate <> Today.ToString("yyyyMMdd") Then
                    DataModel.Data.UpdateCrea(kRID, $"{Todate} 08:00")
                End If
            End If
            ' A form saved for the first time takes the new ID, and so does its content object,
            ' before SaveAll runs.
            If oForm.RecID = 0 Then
                oForm.RecID = kRID
                oForm.Content?.UpdateId(kRID)
            End If
            oForm.Content?.SaveAll()

            pl.Remove(ePanel)
            Dim x As Integer
            Dim lastIdx As Integer
            ' The list is walked from the end (index lastIdx - x), so Remove never shifts an entry
            ' not yet visited; with three panels the indices visited are 2, 1, 0.
            lastIdx = pl.Count - 1
            For x = 0 To lastIdx
                iterPanel = CType(pl(lastIdx - x), nedFormPanel)
                ' First pass: panels without a record type are dropped unsaved, saved panels keep
                ' their own links, and new panels with no parent panel go under the root.
                If iterPanel.RecordType = "" Then
                    pl.Remove(iterPanel)
                ElseIf iterPanel.RecordID > 0 Then
                    NucleusApp.SavePanelToDB(iterPanel, 0, 0)
                    pl.Remove(iterPanel)

                ElseIf iterPanel.ParentPanel = "" Then
                    NucleusApp.SavePanelToDB(iterPanel, kRID, kRID)
                    pl.Remove(iterPanel)
                End If
            Next
            ' Remaining panels hang under another panel. Each pass saves those whose parent now
            ' has an ID, so chains of any depth resolve over several passes. A pass that saves
            ' nothing ends the loop and leaves the rest unsaved.
            Do While pl.Count > 0 And bMoreJobs
                bMoreJobs = False
                lastIdx = pl.Count - 1
                For x = 0 To lastIdx
                    iterPanel = CType(pl(lastIdx - x), nedFormPanel)
                    selfRoot = oForm.FindPanel(iterPanel.ParentPanel).RecordID
                    If selfRoot > 0 Then
                        NucleusApp.SavePanelToDB(iterPanel, kRID, selfRoot)
                        pl.Remove(iterPanel)
                        bMoreJobs = True
                    End If
                Next
            Loop
            pl.Clear()
            ' The confirmation box appears only when AskOnSave is set in the configuration.
            If NucleusApp.AppConfig.AskOnSave Then
                MsgBox("Az új és megváltozott adatok elmentésre kerültek", , "Információ")
            End If

        End If

        iType = ""
        ' iDate becomes the card's DateOpen: today in yyyyMMdd form, or the back-date when one is
        ' given.
        If Todate Is Nothing Then
            iDate = Today.ToString("yyyyMMdd")
        Else
            iDate = Todate
        End If

        ' Chooses the card ID, the owning root and the card Type from the root panel's name; other
        ' names leave iType empty.
        Select Case ePanel.Name
            ' An employer's card is its own record, used as both root and card ID; the documents
            ' panel is parented to it and the employer search form is reset.
            Case "MUNKALTATO"
                kRID = ePanel.RecordID
                selfRoot = ePanel.RecordID
                iType = "Munkáltató"
                oPanel = oForm.FindPanel("DOKUMENTUMOK")
                CType(NucleusApp.AppForms.MunkltKereso, Munkaltatok).Reset()
                If oPanel IsNot Nothing Then oPanel.RecordParent = selfRoot

            Case "REGISZTER"
                kRID = ePanel.RecordID
                oPanel = oForm.FindPanel("DOLGMUNKAHELY")
                ' This ID is stored as the card's ExtraID. The BEOSZTAS step reads it back, or
                ' uses it directly before the card row exists, as the root for job titles.
                TorzsID = CLng(oPanel.Tag)

                ' A worker's card ID comes from the TORZSKARTON panel, while kRID stays the
                ' register record.
                oPanel = oForm.FindPanel("TORZSKARTON")
                selfRoot = oPanel.RecordID
                oPanel = oForm.FindPanel("SZEMADAT")
                'Ha a TAJ szám módosít?
                If oPanel IsNot Nothing And oForm.Text = "Új dolgozó" Then
                    Dim _taj As String = oPanel.GetControlValue("TAJSZAM")
                    ' Only on a new-worker form is the entered TAJ stored against the new register
                    ' root.
                    telroZo.Nucleus.Common.DataModel.Person.AddTAJ(kRID, _taj, True)
                End If

                ' Only the exact text "1 - Férfi" gives the _FI type; any other value, including
                ' empty, gives _NO.
                If oPanel.GetControlValue("NEM") = "1 - Férfi" Then
                    iType = "Törzskarton_FI"
                Else
                    iType = "Törzskarton_NO"
                End If

                oPanel = oForm.FindPanel("BEOSZTAS")
                ' With AddMunkakorok on, the job title is stored once per key as a Munkakor
                ' record, with its BEOSZTAS field renamed to MKOR_NEV.
                If oPanel IsNot Nothing AndAlso NucleusApp.GlobalOptions.AddMunkakorok Then
                    Dim _mkor As String = oPanel.GetControlValue("BEOSZTAS")
                    Dim _mkorRootVal As Object = NucleusApp.DBConn.RunScalarQry("SELECT ExtraID FROM Kartonok WHERE RecordID=" & selfRoot.ToString)
                    ' The card row's ExtraID is the root when the row exists, otherwise the panel
                    ' tag read above.
                    Dim _mkorRoot As Long = If(_mkorRootVal Is Nothing, TorzsID, CLng(_mkorRootVal))

                    If NucleusApp.DBConn.RunScalarQry("SELECT 1 FROM Data WHERE Root=" & _mkorRoot.ToString & " AND RecordType='Munkakor' AND RecordKey='" & If(_mkor, "").Replace("'", "''") & "'") Is Nothing Then
                        NucleusApp.DBConn.RunSqlAddRecord("Munkakor", 1, _mkor, _mkorRoot, _mkorRoot, oPanel.CreateXML.Replace("BEOSZTAS", "MKOR_NEV"))
                    End If
                End If
            ' An examination sheet is its own card; the owning person's root comes from the form's
            ' ExtraID.
            Case "BETEGFORGNAPLO"

                selfRoot = ePanel.RecordID
                kRID = oForm.ExtraID

                If TypeOf oForm.Content Is DataModel.Kartonok.Alkalmassagi Then
                    iType = "Alkalmassagi"
                Else
                    iType = "VizsgalatiLap"
                End If

                ' EESZT sending is later allowed only when the person's TAJ differs from nine
                ' zeros.
                eesztKarton = CType(oForm.Content, DataModel.Kartonok.VizsgalatiLap).PersonalData.TAJ <> "000000000"
                oPanel = oForm.FindPanel("DOKUMENTUMOK")
                If oPanel IsNot Nothing Then
                    oPanel.RecordParent = selfRoot
                    oPanel.RecordRoot = kRID
                End If
        End Select


        ' The card row is inserted once, on the first save, with ExtraID = TorzsID, which is 0
        ' except on the worker path. Later saves only rewrite its Type.
        If NucleusApp.DBConn.RunScalarQry("Select 1 FROM Kartonok WHERE RecordID=" & selfRoot) Is Nothing Then
            NucleusApp.DBConn.RunSqlCmd("INSERT INTO Kartonok (RecordID, ROOT, Type, DateOpen, ExtraID) VALUES(" & selfRoot & ", " & kRID & ",'" & iType & "', '" & iDate & "'," & TorzsID & ")")
            DirectCast(NucleusApp.AppForms.Naptar, NaptarForm)?.RefreshForgNaplo()
            ' A newly inserted card with EESZT enabled and a real TAJ is queued for sending, and
            ' HideControl is called with False for its _EKAT control.
            If EESZTFunctions.EESZTEnabled(False) Then

                If eesztKarton Then
                    EESZTQueueKatSend(selfRoot)
                    ePanel.HideControl("_EKAT", False)
                End If
            End If
        Else
            NucleusApp.DBConn.RunSqlCmd("UPDATE Kartonok SET Type = '" & iType & "' WHERE RecordID=" & selfRoot.ToString)
        End If


        If iType = "Alkalmassagi" Then
            'új dátelem (korlátozmányok) mentése

            oPanel = oForm.FindPanel("KORELOZMENYEK")
            If oPanel IsNot Nothing Then
                ' Medical history is saved only when its text is not blank, keeping one Korelozm
                ' record per root by updating an existing one.
                If Not String.IsNullOrWhiteSpace(oPanel.GetControl("KORELOZMENYEK", False).Text) Then
                    oFVar = NucleusApp.DBConn.RunScalarQry("SELECT ID FROM Data WHERE Root=" & kRID & " AND RecordType='Korelozm'")
                    If oFVar Is Nothing Then
                        NucleusApp.DBConn.RunSqlAddRecord("Korelozm", 1, "KORELOZMENYEK", kRID, kRID, oPanel.CreateXML)
                    Else
                        NucleusApp.DBConn.RunSqlUpdtRecord(DirectCast(oFVar, Long), "Korelozm", 1, "KORELOZMENYEK", kRID, kRID, oPanel.CreateXML)
                    End If
                End If
            End If

            ' kList holds the person's root IDs, used in the IN clauses below.
            Dim kList As String = DataModel.Person.GetSzemRoots(kRID, True)

            ' The base card is changed only if no suitability card of this person opened later
            ' than this one. Saving an older sheet therefore cannot overwrite a newer expiry.
            If NucleusApp.DBConn.RunScalarQry($"SELECT Top(1) 1 FROM Kartonok WHERE Type='Alkalmassagi' AND Root in ({kList}) AND DateOpen>'{NucleusApp.DBConn.RunScalarQry($"SELECT DateOpen FROM Kartonok WHERE RecordID={oForm.RecID}")}'") = Nothing Then
                ' Loads the Torzskart data record of the person's newest base card whose Status is
                ' 0.
                Dim oRecord = NucleusApp.DBConn.RunSqlToRow($"SELECT ID,RecordType,Version,Root,Parent FROM Data WHERE RecordType='Torzskart' AND Root={NucleusApp.DBConn.RunScalarQry($"SELECT Top(1) Root FROM Kartonok WHERE Type Like 'Törzskart%' AND Root in ({kList}) AND Status=0 ORDER BY DateOpen DESC")}")
                If oRecord IsNot Nothing Then
                    Dim newX As String
                    Dim newY As String = oForm.GetControlValue("ALK_VELEMENY", "NEXTDATE")
                    Dim RootID As Long
                    Dim oStat As String = oForm.GetControlValue("ALK_VELEMENY", "ALK_VEL")
                    ' Any opinion other than ALKALMAS makes the base card expire today.
                    If oStat <> "ALKALMAS" Then newY = Today.ToString("yyyy.MM.dd")
                    ' Needs at least ten characters, then keeps just the first ten, the yyyy.MM.dd
                    ' part used as the expiry and the record key.
                    If newY.Length > 9 Then
                        newY = newY.Substring(0, 10)
                        RootID = CType(oRecord(0), Long)
                        newX = $"<?xml version=""1.0"" encoding=""utf-8""?><Record TORZSKART_KITOLT=""{Today:yyyy.MM.dd}"" TORZSKART_LEJAR=""{newY}"" ALK_STAT=""{oStat}"" />"
                        ' The record's type, version, root and parent are taken unchanged from the
                        ' loaded row; only the key and XML change.
                        NucleusApp.DBConn.RunSqlUpdtRecord(RootID, CType(oRecord(1), String), CInt(oRecord(2)), newY, CType(oRecord(3), Long), CType(oRecord(4), Long), newX)

                        'Átíni az időpontot
                        PraxisCalendar.AddOrUpdateCalendarEvent(CDate(newY), CStr(NucleusApp.DBConn.RunScalarQry("SELECT RecordKey From Data WHERE RecordType='SzemAdatok' AND Root=" & kRID.ToString) & ", Törzskarton lejár."), "K", RootID, kRID, 0, False, True)

                        ' Shows the new expiry on the sheet so it matches the base card without
                        ' reloading.
                        oForm.SetControlValue("BETEGFORGNAPLO", "_TORZSKART_ERV", newY)

                    End If
                End If
            End If

        End If

        ' After a sheet is saved, any open base card of the same person reloads its lists.
        If ePanel.Name = "BETEGFORGNAPLO" Then
            RefreshTorzskarton(kRID)
        End If

        If oForm.Text = "Új dolgozó" And (Not skipDiagAndDelete) Then
            oPanel = oForm.FindPanel("SZEMADAT")

            ' An e-card read recorded as a Long tag on the button is moved under the new worker's
            ' root.
            Dim ecb = oPanel.GetControl("_ECARDBUTTON", False)
            If TypeOf ecb.Tag Is Long Then
                DataModel.Data.Recouple(CLng(ecb.Tag), kRID, kRID)
            End If

            ' The new-worker form is closed and the saved card is opened in its place.
            NucleusApp.FormMgr.CloseForm(oForm)
            If kRID > 0 Then OpenKarton(selfRoot)
        End If


    End Sub

    ''' <summary>
    ''' sender is either a Long root ID, which means no form and no parent, or a form or control
    ''' on one. When VizsglapNeeded is set and the form has an examination sheet, the document
    ''' becomes the child of the saved sheet, and Nothing is returned if the sheet is unsaved.
    ''' </summary>
    Friend Function NewRtfDoc(sender As Object, RName As String, RVersion As Integer, VizsglapNeeded As Boolean, ReportTitle As String) As RTFDocument

        Dim _Root As Long
        Dim _Parent As Long
        Dim iForm As nedForm
        Dim reportName As String = RName
        Dim RVer As Integer = RVersion
        Dim RtfDoc As RTFDocument = Nothing

        ' A Long sender is used directly as the root, with no parent and no form.
        If TypeOf sender Is Long Then
            _Root = CType(sender, Long)
            _Parent = 0
            iForm = Nothing
        Else
            If TypeOf sender Is nedForm Then
                iForm = DirectCast(sender, nedForm)
            Else
                iForm = sender.FindForm()
            End If

            ' The sheet's ID becomes the document's parent only if the sheet has been saved;
            ' otherwise the user is told and Nothing is returned.
            If VizsglapNeeded AndAlso iForm.FindPanel("BETEGFORGNAPLO") IsNot Nothing Then
                Dim Vizslap As nedFormPanel = iForm.FindPanel("BETEGFORGNAPLO")
                If Vizslap Is Nothing Then Exit Function

                If Vizslap.RecordID > 0 Then
                    _Root = iForm.ExtraID
                    _Parent = Vizslap.RecordID
                Else
                    MsgBox("A dokumentum készítése előtt a vizsgálati lapot el kell menteni!", MsgBoxStyle.Exclamation, "Dokumentum készítés")
                    Return Nothing
                End If
            Else
                ' Without a needed sheet, the document sits directly under the form's ExtraID
                ' root.
                _Root = iForm.ExtraID
                _Parent = 0
            End If
        End If

        RtfDoc = NucleusApp.LaunchRTFDoc(reportName, RVer, _Root, _Parent, OrvosAdatok, ReportTitle, False)

        If RtfDoc IsNot Nothing Then
            RtfDoc.Show()
            Dim oData As String()
            ' Form data gathered for the report's panel and text fields fills the document; a
            ' Nothing result leaves its fields untouched.
            oData = CType(CollectFormData(RtfDoc.GetReportPanel, RtfDoc.GetTextFields, RtfDoc.Title, RtfDoc.RecordID, RtfDoc.RootID, RtfDoc.ParentID), String())
            If oData IsNot Nothing Then RtfDoc.PopulateTextFields(oData, New String() {})

            NucleusApp.FormMgr.Add(RtfDoc)

            ' This report always gets a fixed ALKFOK text and is locked against changes.
            If reportName = "rtf_Jogsi" Then
                RtfDoc.SetTextField("ALKFOK", "I. fokú")
                RtfDoc.SetProtection(RTFDocument.Protection.NoChanges)
            End If

            'Sablonok feltöltése:
            If reportName.StartsWith("rtf_Beut") Then
                If NucleusApp.GlobalOptions.UseEBeut Then
                    RtfDoc.EnableEESZT(False)
                End If
                RtfDoc.ConfigureMenuItems(True, True, True)

                RtfDoc.AddSablonokMenu(NucleusApp.DBConn.RunSqlToList("SELECT Code FROM lists WHERE Name='RTFSablonokB' ORDER BY Code"), AddressOf RtfSablonCallBack)
            ElseIf reportName.StartsWith("rtf_LBeut") Then
                RtfDoc.DisableEditMenuItems("Vizsgálatkérő sablonok")
                RtfDoc.AddSablonokMenu(Sablonok.GetList("LaborSablonE", False), Nothing)
            ElseIf reportName.StartsWith("rtf_Igaz") Then
                RtfDoc.ConfigureMenuItems(True, False, True)
                RtfDoc.AddSablonokMenu(NucleusApp.DBConn.RunSqlToList("SELECT Code FROM lists WHERE Name='RTFSablonokI' ORDER BY Code"), AddressOf RtfSablonCallBack)
            ElseIf reportName = "rtf_expBej" Then
                RtfDoc.SetTextField("ORV_NEVE", Me.OrvosAdatok.Nev)
            End If

        End If
        Return RtfDoc

    End Function


    Private Sub RefreshTorzskarton(RootID As Long)

        Dim nRootID = 0L
        ' Finds the person's base or outpatient card; no row converts to 0, so nothing is
        ' refreshed.
        If RootID > 0 Then nRootID = CType(NucleusApp.DBConn.RunScalarQry("SELECT RecordID FROM Kartonok WHERE ROOT=" & CStr(RootID) & " AND (Type like 'Törzskarton%' OR Type = 'AmbulansBetegKarton')"), Long)
        If nRootID > 0 Then
            ' Lists are refreshed only when that card's form is currently open.
            Dim torzskarton As nedForm = DirectCast(NucleusApp.FormMgr.FindForm(FormManager.FormTypes.Karton, nRootID), nedForm)
            If torzskarton IsNot Nothing Then PopulateTorzskartonListViews(CType(torzskarton.Content, DataModel.Kartonok.Torzskarton), torzskarton, RootID, nRootID)
        End If
    End Sub

    ''' <summary> TEÁOR kódkereső meghívása. </summary>
    Private Sub SelectTEAOR(tPanel As nedFormPanel, CtlName As String)

        Dim va As String
        ' A new dialog per call, disposed once its result is read; an empty result leaves the
        ' combo unchanged.
        Dim fm As Kodkereso = New Kodkereso("TEÁOR")

        va = fm.ShowDlg
        fm.Dispose()

        If va <> "" Then tPanel.SetComboValue(CtlName, va)
    End Sub

    ''' <summary> FEOR kódkereső meghívása. </summary>
    ''' <param name="tPanel">A form panelje.</param>
    ''' <param name="CtlName">A combo neve.</param>
    Private Sub SelectFEOR(tPanel As nedFormPanel, CtlName As String)

        Dim va As String
        ' Same flow as SelectTEAOR, with the FEOR code list.
        Dim fm As Kodkereso = New Kodkereso("FEOR")

        va = fm.ShowDlg
        fm.Dispose()

        If va <> "" Then tPanel.SetComboValue(CtlName, va)
    End Sub


    Private Sub UpdateBeosztas(Root As Long, tPanel As nedFormPanel, beoszt As String)

        Dim dXML As String
        Dim dataXML As Object
        ' Looks up the Munkakor record with this key stored under the ExtraID of the person's base
        ' card.
        dXML = NucleusApp.DBConn.GetDataXML("Root IN (SELECT ExtraID FROM Kartonok WHERE Root=" & Root.ToString & " AND Type LIKE 'Törzskarton%') AND RecordType='Munkakor' AND RecordKey='" & If(beoszt, "").Replace("'", "''") & "'")
        If Not String.IsNullOrEmpty(dXML) Then
            ' The panel's fields are filled from the job-title record, then its DataXML is put
            ' back so the panel keeps its own record data.
            dataXML = tPanel.DataXML
            tPanel.PopulatePanel(dXML)
            tPanel.DataXML = CType(dataXML, String)
        End If

    End Sub

End Class
