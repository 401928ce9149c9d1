' Opens and deletes prescriptions, starts and saves examination sheets, fills archive forms and
' copies a patient's stored data onto a new sheet, all as part of NucleusUGY. UjVizsgalatiLap
' launches the sheet form and sets its title to "Új vizsgálat". It uses CopyBetegAdatok to fill
' the personal, address, GP and public-care panels. SaveForm relies on that exact title to run its
' new-sheet checks and log-number generation, then writes the root panel, the other panels parent
' before child, and finally the Kartonok and TAJ rows. The EU card record copied by
' CopyBetegAdatok is parked with root and parent 0, with its ID kept in a button's Tag, until
' SaveForm couples it under the patient's root. OpenRecept and DelRecept use the Receptek print
' history and the Gyogyszereles helpers to decide what may still be edited or removed.
Imports System.Xml
Imports System.Security.Cryptography
Imports System.Data.Common
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.Common.DataModel.Kartonok
Imports telroZo.Nucleus.nedRecept
Imports telroZo.Nucleus.EESZT
Imports NucleusApplication = telroZo.Nucleus.NucleusApplication


Partial Public Class NucleusUGY

#Region " Fields "

#End Region


#Region " Forms & Reports "


#Region " Patient card "


#Region " Recepts "
    ''' <summary>
    ''' Shows the prescription editor for the Data record ID. Masolat makes a copy dated today, a
    ''' never-printed prescription is edited as new, and a printed one keeps its last print date.
    ''' </summary>
    Private Sub OpenRecept(sender As nedFormPanel, ID As Long, RCPType As String, Masolat As Boolean)

        ' When no XML comes back for the ID, the method does nothing.
        Dim RecXML As String = NucleusApp.DBConn.GetDataXML("ID=" & ID)
        If RecXML IsNot Nothing Then
            Dim UjRecept As Boolean = False
            Dim RecDate As Date

            Dim frmP As nedForm = DirectCast(CType(sender, Control).FindForm, nedForm)
            ' The log number of the examination sheet that owns the panel goes onto the
            ' prescription.
            Dim NaploSorszam As String = frmP.GetControlValue("BETEGFORGNAPLO", "NAPLOSORSZAM")

            Dim MyRecept As nedRecept

            Dim Beteg As Person = Person.GetPerson(frmP.RecID, True)

            ' A copy starts as a new prescription dated today, and ID 0 is passed on so it is not
            ' tied to the source record.
            If Masolat Then
                UjRecept = True
                RecDate = Today
                ID = 0
            Else
                ' The latest Printed time picks the mode. DBNull (no print rows) means the
                ' prescription is still handled as new with today's date; otherwise it keeps the
                ' last print date, e.g. a prescription printed on the 5th stays dated the 5th when
                ' reopened later.
                Dim MaxPrint As Object = NucleusApp.DBConn.RunScalarQry("SELECT Max(Printed) FROM Receptek WHERE RecordID=" & ID)

                If IsDBNull(MaxPrint) Then
                    UjRecept = True
                    RecDate = Today
                Else
                    RecDate = CDate(MaxPrint)
                End If
            End If

            ' The date is passed as yyyyMMdd text.
            MyRecept = New nedRecept(ID, frmP.RecID, frmP.RecID, Nothing, RecXML, RecDate.ToString("yyyyMMdd"), NaploSorszam, NucleusApp.PuphaDBDate) With {.RCPT_TYPE = RCPType}


            ' Only a new or copied prescription gets its header rebuilt from the current patient;
            ' a printed one is left as loaded from RecXML.
            If UjRecept = True Then
                MyRecept.SetHeader(Beteg, "1")
            End If

            Dim Form As New nedReceptForm("Gyógyszer felírása", NucleusApp.GUI.DPIScale, UjRecept, MyRecept, DirectCast(CType(sender, Control).FindForm, nedForm), False)
            Form.PopulateData()
            Form.Recept.LoadGyogyszer(Not UjRecept, Nothing, True, OrvosAdatok.PecsetSzam, True)
            Form.ShowWarnings()

            ' The handlers are attached only while ShowRecept runs; they are detached and the form
            ' disposed as soon as it returns, so none outlives this call.
            AddHandler Form.GYSZ_FKeyPressed, AddressOf nedReceptForm.FKeyHandler
            AddHandler Form.BNO_F2Pressed, AddressOf Recept_BNO_F2
            AddHandler Form.Save, AddressOf Me.SaveRecept

            Form.ShowRecept()


            ' Afterwards the sheet that opened the editor is raised again. If the drug finder is
            ' open, it loses its target text box and its button for adding to the prescription.
            CType(sender, Control).FindForm.BringToFront()

            If NucleusApp.AppForms.GyogyszerKereso IsNot Nothing Then
                DirectCast(NucleusApp.AppForms.GyogyszerKereso, GyogyszerKereso).B_Receptre.Visible = False
                DirectCast(NucleusApp.AppForms.GyogyszerKereso, GyogyszerKereso).TargetTB = Nothing
            End If

            RemoveHandler Form.GYSZ_FKeyPressed, AddressOf nedReceptForm.FKeyHandler
            RemoveHandler Form.BNO_F2Pressed, AddressOf Recept_BNO_F2
            RemoveHandler Form.Save, AddressOf Me.SaveRecept
            Form.Dispose()
        End If

    End Sub
    ''' <summary>
    ''' Deletes a prescription unless it was printed or sent as an ePrescription. On confirmation
    ''' its drug entries are removed, but the Receptek rows, the Data record and the RS XML data go
    ''' only when nothing else refers to the ID. The acute drug list is refreshed either way.
    ''' </summary>
    Private Sub DelRecept(sender As nedFormPanel, ID As Long)
        Dim frmP As nedForm = CType(CType(sender, Control).FindForm, nedForm)
        Dim BetegID As Long = frmP.RecID
        If Gyogyszereles.HasPrintedOrSent(ID, BetegID) Then
            NucleusApplication.ShowError("Recept törlése", "A kiválasztott recept már nem törölhető, mert már ki lett nyomtatva vagy be lett küldve eReceptként!", frmP)
            Exit Sub
        End If

        If NucleusApplication.ShowYesNoQuestion("Recept törlése", "Biztos, hogy törölni akarja a kiválasztott receptet?", frmP) Then
            Gyogyszereles.TorolGyogyszFelir(ID, frmP.ExtraID, BetegID)
            If Not Gyogyszereles.HasAnyReference(ID) Then
                NucleusApp.DBConn.RunSqlCmd($"DELETE FROM Receptek WHERE RecordID={ID}")
                Data.Delete(ID)
                XmlData.Delete(NucleusApp.DBConn.DBClient, "RS", frmP.ExtraID, ID)
            End If
            UpdateAkutGyogyszerList(CType(frmP.Content, VizsgalatiLap))
        End If
    End Sub
#End Region


    ''' <summary>
    ''' Starts a new examination sheet. ID is the patient's earlier sheet to copy from, or 0 for a
    ''' blank one, and user levels above 2 are turned away.
    ''' </summary>
    Friend Sub UjVizsgalatiLap(ID As Long)

        If NucleusApp.LoggedInUser.UserLevel > 2 Then
            MsgBox("Asszisztensi belépéssel nem lehet új vizsgálati lapot kezdeni!", vbExclamation + vbOKOnly, "Alacsony jogosultsági szint")
            Exit Sub
        End If


        Dim Form As nedForm
        Dim PipaP As nedFormPanel
        ' The form resource and its version come from the Config row VizsgalatiLap; without that
        ' row nothing is opened.
        Dim DefReport = NucleusApp.DBConn.RunSqlToRow("SELECT ResourceName, Version FROM Config WHERE Configpar='VizsgalatiLap'")
        If DefReport IsNot Nothing Then
            Form = NucleusApp.LaunchForm(CStr(DefReport(0)), CInt(DefReport(1)), ID, 0, False)
            If Form IsNot Nothing Then
                ' The sheet content starts with ID 0, and SaveForm later hands it the saved root
                ' ID through UpdateId.
                Dim VL As New VizsgalatiLap(0, ID)
                Form.Content = VL
                ' A sheet begun from the patient's sheet ID ("Új vizsgálat a betegnek") takes over the patient's data written on it.
                If ID > 0 Then CopyBetegAdatok(CLng(NucleusApp.DBConn.DBClient.RunParametricScalar("SELECT ID FROM Data WHERE Root=@Root AND RecordType='SzemAdatok'", "@Root", ID)), Form.FindPanel("SZEMADATOK"))

                PipaP = Form.FindPanel("GYOGYSZERELES")
                VL.LoadAkutGyogyszerLista(PipaP.GetControl("_AKT_GYOGYSZ", False))
                VL.LoadTovkuldLista(Form.FindPanel("TOVABBKULDESEK").GetControl("_TOVABBKULDESEK", False))

                PipaP = Form.FindPanel("DOKUMENTUMOK")
                VL.LoadDokumentumok(PipaP.GetControl("_DOKUMENTUMOK", False), "A vizs")

                PipaP = Form.FindPanel("BETEGFORGNAPLO")
                If PipaP IsNot Nothing Then
                    ' _EKAT stays hidden until SaveForm registers the sheet while EESZT is
                    ' enabled.
                    PipaP.HideControl("_EKAT", True)
                    PipaP.SetControlValue("ORVKOD", OrvosAdatok.PecsetSzam)

                    ' SaveForm tests for exactly this title to run its new-sheet steps, and
                    ' GenerateSerieNums replaces it on the first save. Initialized is reached only
                    ' when the BETEGFORGNAPLO panel exists.
                    Form.Text = "Új vizsgálat"
                    Form.Initialized()
                    Form.Refresh()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Saves a report once its panel's required fields pass CheckPanel; a report without a panel
    ''' name skips that check.
    ''' </summary>
    Private Sub SaveReport(ReportForm As nedReportForm)
        If ReportForm.GetPanelName <> "" Then
            If Not ReportForm.CheckPanel Then
                MsgBox("A dokumentumhoz nincs minden kötelező adat megadva ezért nem lehet elmenteni" & vbNewLine & "Pótolja a hiányzó adatokat, és próbálja újra!", vbExclamation + vbOKOnly, "Hiányos kitöltés")
                Exit Sub
            End If
        End If

        ' Referral panels (names starting with Tovabbkuld) default to the type Beutaló and to the
        ' name of the institution chosen by KGY_KOD. The generic defaults below then fill only
        ' what is still empty.
        If ReportForm.GetPanelName.StartsWith("Tovabbkuld") Then
            If ReportForm.DocumentType = "" Then ReportForm.DocumentType = "Beutaló"
            If ReportForm.DocumentTitle = "" Then ReportForm.DocumentTitle = CStr(NucleusApp.DBConn.RunScalarQry("SELECT KGY_NEV FROM INTEZMENYEK WHERE KGY_KOD='" & Replace(ReportForm.GetReportPanel.GetControlValue("KGY_KOD"), "'", "''") & "'"))
        End If
        If ReportForm.DocumentType = "" Then ReportForm.DocumentType = "Egyéb dokumentum"
        If ReportForm.DocumentTitle = "" Then ReportForm.DocumentTitle = ReportForm.Title

        ' After a referral is saved, the open examination sheet whose ID equals the report's
        ' ParentID, if there is one, reloads its referral list.
        If NucleusApp.SaveReportToDB(ReportForm, Nothing, Nothing) Then
            If ReportForm.GetPanelName.StartsWith("Tovabbkuld") Then
                Dim Form As nedForm = CType(NucleusApp.FormMgr.FindForm(FormManager.FormTypes.VizsgalatiLap, ReportForm.ParentID), nedForm)
                If Form IsNot Nothing Then
                    DirectCast(Form.Content, VizsgalatiLap).LoadTovkuldLista(Nothing)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills each panel of an archive form for RecordID. The root panel comes from the live Data
    ''' row of the record's Root, TORZSKARTON from the archived record itself, and other panels from
    ''' its child rows matched by type, version and, when Param is set, by key.
    ''' </summary>
    Private Sub PopulateArchiveForm(Form As nedForm, ByVal RecordID As Long, ByVal TitleRecKey As String)
        Dim Data As DataTable = Nothing
        Dim Row As DataRow
        Dim RecordXml As String
        Dim PipaP As nedFormPanel
        Dim RootID As Long = CLng(NucleusApp.DBConn.RunScalarQry($"SELECT Root FROM ArchiveData WHERE ID={RecordID}"))
        ' A Root of 0 marks a record that is its own root.
        If RootID = 0 Then RootID = RecordID

        Form.RecID = RecordID

        For Each PipaP In Form.Panels
            If PipaP.Name = Form.RootPanel Then
                Data = NucleusApp.DBConn.RunSqlToTable($"SELECT * FROM Data WHERE ID={RootID}")
            ElseIf PipaP.Name = "TORZSKARTON" Then
                Data = NucleusApp.DBConn.RunSqlToTable($"SELECT * FROM ArchiveData WHERE ID={RecordID}")
            Else
                If PipaP.Param <> "" Then
                    Data = NucleusApp.DBConn.RunSqlToTable($"SELECT * FROM ArchiveData WHERE Parent={RecordID} and RecordType='{PipaP.RecordType}' and Version={PipaP.RecordVersion} and Recordkey='{PipaP.Param}'")
                Else
                    Data = NucleusApp.DBConn.RunSqlToTable($"SELECT * FROM ArchiveData WHERE Parent={CStr(RecordID)} and RecordType='{PipaP.RecordType}' and Version={PipaP.RecordVersion}")
                End If
            End If

            If Data IsNot Nothing Then
                ' Only the first matching row is used for each panel.
                Row = Data.Rows(0)
                ' When the row's type equals TitleRecKey, its RecordKey becomes the window title.
                If TitleRecKey IsNot Nothing Then
                    If TitleRecKey = DirectCast(Row("RecordType"), String) Then
                        Form.Text = CStr(Row("RecordKey"))
                        Form.Refresh()
                    End If
                End If
                ' An empty XML column falls back to LargeXML.
                If String.IsNullOrEmpty(CStr(Row("XML"))) Then
                    RecordXml = CStr(Row("LargeXML"))
                Else
                    RecordXml = CStr(Row("XML"))
                End If
                PipaP.PopulatePanel(CStr(Row("RecordType")), CInt(Row("Version")), CLng(Row("ID")), CStr(Row("RecordKey")), CLng(Row("Root")), CLng(Row("Parent")), RecordXml)
                Row = Nothing
                Data.Clear()
                Data.Dispose()
            End If
        Next
        Form.Initialized()
        If Data IsNot Nothing Then
            Data.Clear()
            Data.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Gives a new BETEGFORGNAPLO record its log number, time and window title. The result is True
    ''' only when no number could be made, and SaveForm takes True as a signal to stop; any other
    ''' panel returns False untouched.
    ''' </summary>
    Private Function GenerateSerieNums(oForm As nedForm, oPanel As nedFormPanel) As Boolean
        GenerateSerieNums = False
        If oPanel.Name = "BETEGFORGNAPLO" And oPanel.RecordID = 0 Then

            Dim Sorszam As String = NewNaploSorszam()
            If Sorszam Is Nothing Then
                MsgBox("A naplósorszám generálása nem sikerült. Az adatok elmentése nem folytatható!", vbExclamation + vbOKOnly, "Naplósorszám generálási hiba")
                GenerateSerieNums = True
            Else
                CType(oPanel, Control).Controls("NAPLOSORSZAM").Text = Sorszam
                ' The title becomes "family given (birth date) : yyyy.MM.dd HH:mm". This also ends
                ' the "Új vizsgálat" title, so later saves skip the new-sheet branch.
                CType(oForm, Control).Text = oForm.GetControlValue("SZEMADATOK", "CSALADI_NEV") & " " & oForm.GetControlValue("SZEMADATOK", "KERESZTNEV") & " (" & oForm.GetControlValue("SZEMADATOK", "SZUL_IDO") & ") : " & Now.ToString("yyyy.MM.dd HH:mm")
                oPanel.SetControlValue("_TIME", Now.ToString("HH:mm"))
                CType(oForm, Control).Refresh()
            End If
            ' _BT2 is hidden whether or not a number was made.
            oPanel.HideControl("_BT2", True)
        End If
    End Function

    ''' <summary>
    ''' Saves a whole form: it checks a new sheet's birth date, saves the root panel, then the other
    ''' panels parent before child, and finally records the sheet in Kartonok and the TAJ table.
    ''' Todate, when given as yyyyMMdd, backdates the creation time and the opening date.
    ''' </summary>
    Private Sub SaveForm(oForm As nedForm, Todate As String, SkipSerieGeneration As Boolean)
        Dim FOPanel As nedFormPanel
        Dim SubPanel As nedFormPanel
        Dim PersonID As Long = 0
        Dim JdRecID As Long = 0
        Dim VizsgID As Long = 0
        Dim TAJ As String = ""
        Dim Ujbeteg As Boolean = False
        Dim SzulDatum As Date
        Dim QueryObj As Object = Nothing

        Cursor.Current = Cursors.WaitCursor
        FOPanel = oForm.FindPanel(oForm.RootPanel)

        ' Ujbeteg is still False here, so the test rests only on the title set by UjVizsgalatiLap.
        If oForm.Text = "Új vizsgálat" And Not Ujbeteg Then
            TAJ = oForm.GetControlValue("SZEMADATOK", "TAJSZAM")
            Dim SzulDatumStr As String = oForm.GetControlValue("SZEMADATOK", "SZUL_IDO")


            ' A failed parse leaves SzulDatum at Date.MinValue, which the 120-year limit rejects.
            ' Text shorter than 10 characters, e.g. "1970.1.1", is rejected as well.
            Date.TryParse(SzulDatumStr, SzulDatum)
            If SzulDatumStr.Length < 10 Or SzulDatum < Today.AddYears(-120) Then
                MsgBox("A születési dátum nem megfelelő! Az új vizsgálati lap elmentése nem lehetséges!", vbExclamation + vbOKOnly, "Új vizsgálat")
                Exit Sub
            End If
            ' A TAJ row found here links the sheet to that person's root. QueryObj stays Nothing
            ' otherwise, and that later decides whether a TAJ row is inserted.
            QueryObj = NucleusApp.DBConn.RunScalarQry("SELECT ROOT FROM TAJ WHERE TAJ='" & Replace(TAJ, "'", "''") & "'")
            If QueryObj IsNot Nothing Then PersonID = CLng(QueryObj)
            If Not SkipSerieGeneration And FOPanel.RecordID = 0 Then
                ' GenerateSerieNums returns True when no log number could be made; the save then
                ' stops here and writes nothing.
                Ujbeteg = GenerateSerieNums(oForm, FOPanel)
                If Ujbeteg Then
                    Cursor.Current = Cursors.Arrow
                    Exit Sub
                End If
            End If
        End If

        oForm.Content?.RootPanelChanged(False)

        If Not Ujbeteg Then
            Dim LoopCnt As Integer
            Dim NeedMoreLoop As Boolean = True
            ' A copy of the panel list is drained as panels are saved, so the form's own list is
            ' left intact.
            Dim ToSaveSet As ArrayList = CType(oForm.Panels.Clone, ArrayList)

            ' The root panel is saved first with no parent or root, because its ID becomes the
            ' root and parent of the rest.
            JdRecID = NucleusApp.SavePanelToDB(FOPanel, 0, 0)
            ' A new log row is the root of its sheet (also one begun from an earlier sheet), as the earlier sheets' list joins it (ShowHistoryPopup).
            If FOPanel.RecordRoot <> JdRecID AndAlso JdRecID > 0 AndAlso Data.Recouple(JdRecID, JdRecID, 0) Then FOPanel.RecordRoot = JdRecID
            If Todate IsNot Nothing Then
                ' A backdated sheet is stamped at 08:00 on Todate.
                If Todate <> Today.ToString("yyyyMMdd") Then
                    Data.UpdateCrea(JdRecID, $"{Todate} 08:00")
                End If
            End If
            ' On a first save, the form and its content take over the new root ID.
            If oForm.RecID = 0 Then
                oForm.RecID = JdRecID
                If oForm.Content IsNot Nothing Then
                    oForm.Content?.UpdateId(JdRecID)
                    If TypeOf oForm.Content Is VizsgalatiLap Then
                        DirectCast(oForm.Content, VizsgalatiLap).SetPIDasID()
                    End If
                End If
            End If
            oForm.Content?.SaveAll()

            ToSaveSet.Remove(FOPanel)
            LoopCnt = ToSaveSet.Count - 1
            Dim ParentPanel As nedFormPanel
            ' Walking from the end lets items be removed without skipping unvisited ones. Panels
            ' without a record type are dropped, stored ones are updated in place, new top-level
            ' panels are saved under the root, and new child panels wait for the next loop.
            For LoopCnt2 As Integer = 0 To LoopCnt
                ParentPanel = CType(ToSaveSet.Item(LoopCnt - LoopCnt2), nedFormPanel)
                If ParentPanel.RecordType = "" Then
                    ToSaveSet.Remove(ParentPanel)
                ElseIf ParentPanel.RecordID > 0 Then
                    NucleusApp.SavePanelToDB(ParentPanel, 0, 0)
                    ToSaveSet.Remove(ParentPanel)
                ElseIf ParentPanel.ParentPanel = "" Then
                    NucleusApp.SavePanelToDB(ParentPanel, JdRecID, JdRecID)
                    ToSaveSet.Remove(ParentPanel)
                End If
            Next

            ' Each pass saves the children whose parent panel now has an ID, so a grandchild is
            ' saved one pass after its parent. The loop ends when a pass saves nothing, which
            ' leaves any panel whose parent never got an ID unsaved.
            While ToSaveSet.Count > 0 And NeedMoreLoop
                NeedMoreLoop = False
                LoopCnt = ToSaveSet.Count - 1
                For LoopCnt2 As Integer = 0 To LoopCnt
                    ParentPanel = CType(ToSaveSet.Item(LoopCnt - LoopCnt2), nedFormPanel)
                    VizsgID = oForm.FindPanel(ParentPanel.ParentPanel).RecordID
                    If VizsgID > 0 Then
                        NucleusApp.SavePanelToDB(ParentPanel, JdRecID, VizsgID)
                        ToSaveSet.Remove(ParentPanel)
                        NeedMoreLoop = True
                    End If
                Next
            End While
            ToSaveSet.Clear()

            If NucleusApp.AppConfig.AskOnSave Then MsgBox("Az új és megváltozott adatok elmentésre kerültek", MsgBoxStyle.OkOnly, "Információ")
        End If
        'Naptérbejegyzés
        '----------------
        Dim DType As String = ""
        Dim LastMod As String
        If Todate Is Nothing Then
            LastMod = Today.ToString("yyyyMMdd")
        Else
            LastMod = Todate
        End If


        ' Only a BETEGFORGNAPLO root fills the Kartonok entry with the type VizsgalatiLap; other
        ' roots leave DType empty.
        Select Case FOPanel.Name
            Case "BETEGFORGNAPLO"
                VizsgID = FOPanel.RecordID
                JdRecID = oForm.RecID
                DType = "VizsgalatiLap"


                SubPanel = oForm.FindPanel("DOKUMENTUMOK")
                If SubPanel IsNot Nothing Then
                    ' Documents hang under the log record as parent and under the sheet root as
                    ' root.
                    SubPanel.RecordParent = VizsgID
                    SubPanel.RecordRoot = JdRecID
                End If

                SubPanel = oForm.FindPanel("SZEMADATOK")
                If SubPanel IsNot Nothing Then
                    ' Without a TAJ match, the personal-data record itself identifies the patient.
                    If PersonID = 0 Then
                        PersonID = SubPanel.RecordID
                    End If
                    SubPanel.LockControls(True, 1)
                    SubPanel.HideControl("_BETEGKERESO", True)
                End If

                Dim EUCardButton As Control = SubPanel.GetControl("_ECARDBUTTON", False)
                ' A Long tag is the ID of the EU card record that CopyBetegAdatok parked with root
                ' and parent 0; here it is moved under the patient's root.
                If TypeOf EUCardButton.Tag Is Long Then
                    Data.Recouple(CType(EUCardButton.Tag, Long), SubPanel.RecordRoot, SubPanel.RecordRoot)
                End If

                ' Only a usable TAJ (not empty, not "000 000 000", not starting with 6, 7 or 8) is
                ' registered, and only if no TAJ row matched earlier. Otherwise the person ID is
                ' stored negated, e.g. 1234 becomes -1234.
                If TAJ <> "" AndAlso (TAJ <> "000 000 000" And TAJ.Substring(0, 1) <> "6" And TAJ.Substring(0, 1) <> "7" And TAJ.Substring(0, 1) <> "8") Then
                    If QueryObj Is Nothing Then
                        NucleusApp.DBConn.RunSqlCmd("INSERT INTO TAJ (ROOT, TAJ) VALUES(" & PersonID & ",'" & Replace(TAJ, "'", "''") & "')")
                    End If
                    FOPanel.HideControl("_TAJELL", False)
                    NucleusApp.AppForms.TAJKonzol?.CheckTAJ(TAJ, oForm)
                Else
                    PersonID = -1 * PersonID
                End If
            Case ""
                'NOP
            Case Else
        End Select

        oForm.ExtraID = JdRecID

        ' A sheet gets its Kartonok row once, on the first save, with DateOpen set to Todate or
        ' today and ExtraID set to the signed person ID.
        If NucleusApp.DBConn.RunScalarQry("SELECT 1 FROM Kartonok WHERE RecordID=" & VizsgID) Is Nothing Then
            NucleusApp.DBConn.RunSqlCmd("INSERT INTO Kartonok (RecordID, ROOT, Type, DateOpen, ExtraID, Prx) " & "VALUES(" & VizsgID & "," & JdRecID & ",'" & DType & "', '" & LastMod & "'," & PersonID & "," & NucleusApp.LoggedInUser.Praxis & ")")
            DirectCast(NucleusApp.AppForms.Naptar, NaptarForm)?.RefreshForgNaplo()

            ' With EESZT enabled, a new examination sheet is queued for sending and its _EKAT
            ' control is shown.
            If EESZTFunctions.EESZTEnabled(False) Then
                If DType = "VizsgalatiLap" Then
                    EESZTQueueKatSend(VizsgID)
                End If
                FOPanel.HideControl("_EKAT", False)
            End If
        ElseIf TAJ = "" And JdRecID > 0 Then
            TAJ = oForm.GetControlValue("SZEMADATOK", "TAJSZAM")
            ' CLng of a missing result gives 0, so 0 means this TAJ is not registered.
            If CLng(NucleusApp.DBConn.RunScalarQry("SELECT ROOT FROM TAJ WHERE TAJ='" & Replace(TAJ, "'", "''") & "'")) = 0 Then
                SubPanel = oForm.FindPanel("SZEMADATOK")
                NucleusApp.DBConn.RunSqlCmd("DELETE FROM TAJ WHERE Root=" & SubPanel.RecordID)
                If TAJ <> "" AndAlso (TAJ(0) <> "8" And TAJ(0) <> "7" And TAJ(0) <> "6" And TAJ <> "000 000 000") Then
                    NucleusApp.DBConn.RunSqlCmd("INSERT INTO TAJ (ROOT, TAJ) VALUES(" & SubPanel.RecordID & ",'" & Replace(TAJ, "'", "''") & "')")
                    PersonID = SubPanel.RecordID
                Else
                    PersonID = -1 * SubPanel.RecordID
                End If
                NucleusApp.DBConn.RunSqlCmd("UPDATE Kartonok SET ExtraID=" & PersonID & " WHERE RecordID=" & VizsgID)
            End If
        End If

        Cursor.Current = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Copies a patient's stored data, found from the SzemAdatok Data row ID, either onto a whole
    ''' new sheet or onto a single panel.
    ''' </summary>
    Private Sub CopyBetegAdatok(ID As Long, oPanel As nedFormPanel)
        ' One row brings the personal XML together with the same root's address, GP, public-care
        ' and EU card records; the left joins give DBNull for any that are missing.
        Dim BetegData() As Object = NucleusApp.DBConn.RunSqlToRow("SELECT D1.XML XML1, D2.XML XML2, D3.XML XML3, D4.XML XML4, D5.RecordKey, D5.XML XML5 " & "FROM Data D1 LEFT OUTER JOIN Data D2 ON D1.Root=D2.Root AND D2.RecordType = 'Lakcim' " & "LEFT OUTER JOIN Data D3 ON D1.Root=D3.Root AND D3.RecordType = 'HaziOrvos' " & "LEFT OUTER JOIN Data D4 ON D1.Root=D4.Root AND D4.RecordType = 'KozgyogyEl' " & "LEFT OUTER JOIN Data D5 ON D1.Root=D5.Root AND D5.RecordType = 'EUCard' " & "WHERE D1.ID=" & ID)
        oPanel.PopulatePanel(CStr(BetegData(0)))
        If Not IsDBNull(BetegData(5)) Then
            ' The EU card is copied to a new record with root and parent 0. Its ID is kept in the
            ' button's Tag until SaveForm couples it under the new root.
            oPanel.GetControl("_ECARDBUTTON", False).Tag = NucleusApp.DBConn.RunSqlAddRecord("EUCard", 1, CStr(BetegData(4)), 0, 0, CStr(BetegData(5)))
        End If
        Dim frm As Form = CType(oPanel, Control).FindForm
        If TypeOf frm Is nedForm Then
            Dim nFrm As nedForm = CType(frm, nedForm)
            If Not IsDBNull(BetegData(1)) Then
                oPanel = nFrm.FindPanel("CIM")
                oPanel.PopulatePanel(CStr(BetegData(1)))
            End If
            If Not IsDBNull(BetegData(2)) Then
                oPanel = nFrm.FindPanel("HAZIORVOS")
                oPanel.PopulatePanel(CStr(BetegData(2)))
            End If
            If Not IsDBNull(BetegData(3)) Then
                oPanel = nFrm.FindPanel("KOZGYOGY")
                oPanel.PopulatePanel(CStr(BetegData(3)))
            End If
            ' A label sized from KartScale is handed to the note control, which is placed at the
            ' same corner (2,40) of the form.
            Dim LabelPlacer As New Label
            LabelPlacer.SetBounds(2, 40, NucleusApp.GUI.KartScale * 2, NucleusApp.GUI.KartScale * 3)
            CType(nFrm, Control).Controls.Add(LabelPlacer)
            Dim ncPost As New PostitCtl(ID, LabelPlacer) With {.Top = 40, .Left = 2}
            CType(nFrm, Control).Controls.Add(ncPost)
            ncPost.BringToFront()
            ' The note opens expanded only when the OpenRed option is set and its priority is A;
            ' otherwise it is collapsed.
            If NucleusApp.GlobalOptions.OpenRed AndAlso ncPost.GetPrio = "A" Then
                ncPost.Expand()
            Else
                ncPost.Collapse()
            End If
        Else
            ' Outside a nedForm only the given panel is filled, first with the personal XML and
            ' then with the address. Its BETEG_NEVE then shows "family given (TAJ)".
            If Not IsDBNull(BetegData(1)) Then
                oPanel.PopulatePanel(CStr(BetegData(1)))
            End If
            oPanel.GetControl("BETEG_NEVE", False).Text = XmlFunctions.GetXMLAttributesFormatted(CStr(BetegData(0)), "Record", "{0} {1} ({2})", New String() {"CSALADI_NEV", "KERESZTNEV", "TAJSZAM"})
        End If


    End Sub
#End Region

#End Region


End Class
