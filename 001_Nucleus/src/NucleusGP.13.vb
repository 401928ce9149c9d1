' Turns patient records stored as XML in the Data table into list views and text for the patient
' forms, and handles actions started from form panels. The list builders send SQL that they
' assemble from root ids through NucleusApp.DBConn. They unpack each record's XML with
' XmlFunctions into DataTable rows, and each returns an empty table or string when nothing
' matches. EletutCallBack receives OEP results as an Object array and rewrites the matching eletut
' rows, then notifies the open EletutForm. The diagnosis, care and register actions read the
' selected DIAGNOZIS row or SZEMADAT values and write through panels and the database. The
' printing routines pass the configured VPrinter settings to ReceptPrintQueue.
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.Common.DataModel.Kartonok
Imports telroZo.Nucleus.nedRecept

Partial Public Class NucleusGP

    ''' <summary>
    ''' Returns one row per distinct S_KOD, dated with the newest record that contains it. For
    ''' example, code A found in records created on days d1 and d2 (d2 later) yields a single row
    ''' with d2 and "A - name". When no Szuresek rows or SZURES items exist, the result has no
    ''' columns at all.
    ''' </summary>
    Private Function CreateSzuresekList(ByVal Root As Long, ByVal Parent As Long) As DataTable
        Dim sql As String
        Dim ListData As DataTable = New DataTable
        ' Matches Szuresek records whose ROOT is Root itself, or is any Kartonok record under Root
        ' other than Parent. Results are ordered by creation time.
        sql = "SELECT XML, Created FROM Data WHERE RecordType='Szuresek' AND ((ROOT IN (SELECT RecordID FROM Kartonok WHERE ROOT = " & Root & ") AND ROOT<> " & Parent & ") OR ROOT = " & Root & ") ORDER BY Created"
        Dim SzuresekData As DataTable = NucleusApp.DBConn.RunSqlToTable(sql)
        If SzuresekData IsNot Nothing Then
            Dim SZURES_list As DataTable
            Dim vdatum, sz_kod, sz_nev, sz_kod2 As String
            Dim szRow As DataRow
            Dim szlistRow As DataRow
            Dim tmpDataTable As New DataTable
            tmpDataTable.Columns.Add("Dátum", GetType(System.String))
            tmpDataTable.Columns.Add("S_KOD", GetType(System.String))
            tmpDataTable.Columns.Add("S_NEV", GetType(System.String))
            For Each szRow In SzuresekData.Rows
                ' A single Data row's XML can hold several SZURES items, and each item becomes a
                ' temporary row stamped with that record's Created date.
                SZURES_list = XmlFunctions.GetXMLAllListItems(szRow.Item("XML"), "SZURES")
                If SZURES_list IsNot Nothing Then
                    For Each szlistRow In SZURES_list.Rows
                        ' Formats Created as yyyy.MM.dd, so that a plain string sort on Dátum
                        ' later matches date order.
                        vdatum = Format(szRow.Item("Created"), "yyyy.MM.dd")
                        sz_kod = szlistRow.Item("S_KOD").ToString()
                        sz_nev = szlistRow.Item("S_NEV").ToString()
                        tmpDataTable.Rows.Add(vdatum, sz_kod, sz_nev)
                    Next
                    SZURES_list.Clear()
                    SZURES_list.Dispose()
                End If
            Next
            ' Output columns are added only when there is at least one item, so callers can see an
            ' empty result as a zero-column table.
            If tmpDataTable.Rows.Count > 0 Then
                ListData.Columns.Add("Dátum", GetType(System.String))
                ListData.Columns.Add("SZURES", GetType(System.String))
                ' Sorting by code and then by date descending puts the newest entry first within
                ' each code group.
                Dim v As DataView = New DataView(tmpDataTable) With {.Sort = "[S_KOD], [Dátum] DESC"}
                sz_kod2 = ""
                For I = 0 To v.Count - 1
                    vdatum = v(I)("Dátum").ToString
                    sz_kod = v(I)("S_KOD").ToString
                    sz_nev = v(I)("S_NEV").ToString
                    ' sz_kod2 holds the previous code, so only the first (newest) row of each code
                    ' group is emitted.
                    If sz_kod2 <> sz_kod Then
                        ListData.Rows.Add(vdatum, sz_kod & " - " & sz_nev)
                        sz_kod2 = sz_kod
                    End If
                Next
                v.Dispose()
                tmpDataTable.Clear()
            End If
            tmpDataTable.Dispose()
            SzuresekData.Clear()
            SzuresekData.Dispose()
        End If
        Return ListData
    End Function

    ''' <summary>
    ''' sender must be an Object array. Element 0 is the patient root id. Element 1 is an Eredmeny
    ''' on success, a Long passed to JegyOK, or anything else passed to Error. The database is
    ''' updated even when no EletutForm is open for the root.
    ''' </summary>
    Private Sub EletutCallBack(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim Param() As Object
        Dim PanelForm As EletutForm
        Dim Root As Long
        Param = CType(sender, Object())
        Root = Param(0)
        ' PanelForm is Nothing when no eletut form is open for this root, which is why every
        ' notification below is guarded.
        PanelForm = NucleusApp.FormMgr.FindForm(FormManager.FormTypes.eletut, Root)
        If TypeOf Param(1) Is telroZo.Nucleus.Common.hu.oep.eletut.Eredmeny Then
            Dim ered As telroZo.Nucleus.Common.hu.oep.eletut.Eredmeny = CType(Param(1), telroZo.Nucleus.Common.hu.oep.eletut.Eredmeny)
            If ered.ellatasok IsNot Nothing Then
                For Each Ellatas In ered.ellatasok
                    ' Deleting the row with the same root, source, type, start and title before
                    ' inserting keeps one row per item, so the same result can be fetched
                    ' repeatedly without duplicates. Single quotes are doubled so that the text
                    ' fits inside SQL literals.
                    NucleusApp.DBConn.RunSqlCmd("DELETE FROM eletut WHERE Root=" & Root.ToString & " AND Source='OEP' AND Type='Ellatas' AND FromDt='" & Ellatas.kezdete.Replace("'", "''") & "' AND Title='" & Ellatas.ellatas_neve.Replace("'", "''") & "'")
                    Dim vege As String
                    ' An empty end date is stored as SQL null in ToDt; otherwise it is written as
                    ' a quoted literal.
                    If Ellatas.vege = "" Then
                        vege = "null"
                    Else
                        vege = "'" + Ellatas.vege.Replace("'", "''") + "'"
                    End If
                    NucleusApp.DBConn.RunSqlCmd("INSERT INTO eletut (Root, Source, Type, FromDt, ToDt, Title, Orv_kod, Orv_nev, Int_nev, int_cim) Values (" & Root.ToString & ",'OEP','Ellatas','" & Ellatas.kezdete.Replace("'", "''") & "'," & vege & ",'" & Ellatas.ellatas_neve.Replace("'", "''") & "','" & Ellatas.orv_kod.Replace("'", "''") & "','" & Ellatas.orv_nev.Replace("'", "''") & "','" & Ellatas.szolg_nev.Replace("'", "''") & "','" & Ellatas.szolg_cim.Replace("'", "''") & "')")
                Next
            End If

            If ered.venyek IsNot Nothing Then
                For Each Venyek In ered.venyek
                    ' Prescription fills are keyed on the kivaltas date and the termek name. They
                    ' have no ToDt, and the patient name and address go into the Int_nev and
                    ' int_cim columns.
                    NucleusApp.DBConn.RunSqlCmd("DELETE FROM eletut WHERE Root=" & Root.ToString & " AND Source='OEP' AND Type='Kivaltas' AND FromDt='" & Venyek.kivaltas.Replace("'", "''") & "' AND Title='" & Venyek.termek.Replace("'", "''") & "'")
                    NucleusApp.DBConn.RunSqlCmd("INSERT INTO eletut (Root, Source, Type, FromDt, Title, Orv_kod, Orv_nev, Int_nev, int_cim) Values (" & Root.ToString & ",'OEP','Kivaltas','" & Venyek.kivaltas.Replace("'", "''") & "','" & Venyek.termek.Replace("'", "''") & "','" & Venyek.orv_kod.Replace("'", "''") & "','" & Venyek.orv_nev.Replace("'", "''") & "','" & Venyek.pat_nev.Replace("'", "''") & "','" & Venyek.pat_cim.Replace("'", "''") & "')")
                Next
            End If
            ' The form is told of success only after all the deletes and inserts have run.
            If PanelForm IsNot Nothing Then PanelForm.EredmenyOK()
        ElseIf TypeOf Param(1) Is Long Then
            If PanelForm IsNot Nothing Then PanelForm.JegyOK(Param(1))
        Else
            If PanelForm IsNot Nothing Then PanelForm.Error(Param(1))
        End If
    End Sub

    ''' <summary>
    ''' Reads the Labor records attached directly to the patient, where Parent equals Root, and
    ''' flattens their LABORLIST items into three text columns. The columns exist whenever the XML
    ''' query returns data, even if that data has no LABORLIST items.
    ''' </summary>
    Private Function CreateLaborAlapList(ByVal Root As Long) As DataTable
        Dim ListData As DataTable = New DataTable
        Dim TempData As DataTable
        Dim DataSet As String = NucleusApp.DBConn.GetDataXML("RecordType='Labor' AND Root = " & Root & " AND Parent = " & Root)
        If DataSet IsNot Nothing Then
            Dim VIZSGALAT, ERTEK, MEGYS As String
            ListData.Columns.Add("Vizsgálat", GetType(System.String))
            ListData.Columns.Add("Érték", GetType(System.String))
            ListData.Columns.Add("Mértékegység", GetType(System.String))
            TempData = XmlFunctions.GetXMLAllListItems(DataSet, "LABORLIST")
            If TempData IsNot Nothing Then
                For Each DataRow As DataRow In TempData.Rows
                    VIZSGALAT = DataRow.Item("VIZSGALAT").ToString()
                    ERTEK = DataRow.Item("ERTEK").ToString()
                    MEGYS = DataRow.Item("MEGYS").ToString()
                    ListData.Rows.Add(VIZSGALAT, ERTEK, MEGYS)
                Next
                TempData.Clear()
                TempData.Dispose()
            End If
        End If
        Return ListData
    End Function

    ''' <summary>
    ''' The form's Content is passed to parameters typed VizsgalatiLap, so this only works on forms
    ''' whose content is an examination sheet.
    ''' </summary>
    Private Sub UpdateGyogyszerLists(ByVal oPanel As nedFormPanel)
        Dim ActiveForm As nedForm = oPanel.FindForm
        UpdateAllGyogyszerList(ActiveForm.Content, ActiveForm.RecID)
        UpdateAkutGyogyszerList(ActiveForm.Content)
    End Sub

    ''' <summary>
    ''' Opens the MarkWrong dialog modally for the form's record. Both medication lists are reloaded
    ''' afterwards, so the marks made in the dialog show up.
    ''' </summary>
    Private Sub MarkWrongRecepts(ByVal oPanel As nedFormPanel)
        Dim ActiveForm As nedForm = oPanel.FindForm()
        Dim Form As MarkWrong = New MarkWrong(ActiveForm.RecID, True)
        Form.ShowDialog()
        Form.Dispose()
        UpdateAllGyogyszerList(ActiveForm.Content, ActiveForm.RecID)
        UpdateAkutGyogyszerList(ActiveForm.Content)
    End Sub

    ''' <summary>
    ''' Replaces the given form with a Törzskarton form and registers the patient. The template
    ''' depends on the patient: under 15 years gives _GY, otherwise NEM "1 - Férfi" gives _FI and
    ''' any other value gives _NO; a 40-year-old with another NEM value gets Törzskarton_NO. It
    ''' returns False if SZEMADAT is missing, the template has no version, the launch fails or no
    ''' register number is issued. In that last case the original form has already been closed.
    ''' </summary>
    Private Function AmbulansbolSajat(ByVal tForm As nedForm) As Boolean
        Dim Resource As String
        Dim Version As Integer
        Dim Root, RecID As Long
        Dim RegisztrID As Integer
        Dim ConfigPar As NucleusApplication.ConfigPar
        Dim TKpanel, RegiszterPanel As nedFormPanel
        TKpanel = tForm.FindPanel("SZEMADAT")
        If TKpanel IsNot Nothing Then
            RecID = TKpanel.RecordID
            Root = TKpanel.RecordRoot
            Select Case Person.CalcEletkor(TKpanel.GetControlValue("SZUL_IDO"), DateIntervals.Year)
                Case < 15 : Resource = "Törzskarton_GY"
                Case Else
                    If TKpanel.GetControlValue("NEM") = "1 - Férfi" Then
                        Resource = "Törzskarton_FI"
                    Else
                        Resource = "Törzskarton_NO"
                    End If
            End Select
            ConfigPar = New NucleusApplication.ConfigPar(Resource)
            Version = ConfigPar.Version
            ' A Version above zero means the chosen resource is configured, and only then is a
            ' form launched.
            If Version > 0 Then
                Dim NewForm As nedForm
                Cursor.Current = Cursors.WaitCursor
                NewForm = NucleusApp.LaunchForm(ConfigPar.Resource, ConfigPar.Version, Root, RecID, False)
                Cursor.Current = Cursors.Arrow
                If NewForm IsNot Nothing Then
                    ' The source form is closed only after the new form has opened successfully.
                    NucleusApp.FormMgr.CloseForm(tForm)
                    RegisztrID = NucleusApp.NewRegiszter()
                    If RegisztrID = 0 Then
                        Return False
                    Else
                        Dim datString As String = Today.ToString("yyyy.MM.dd")
                        AmbulansbolSajat = True
                        NewForm.HideControl("REGIORVOS", True)
                        RegiszterPanel = NewForm.FindPanel("REGISZTER")
                        ' Pads the id to five digits by keeping the last five characters, so 42
                        ' becomes "00042" and 123456 becomes "23456".
                        RegiszterPanel.SetControlValue("REGISZTERSZAM", Right("00000" & RegisztrID, 5))
                        RegiszterPanel.SetControlValue("BEJELENT_IDO", datString)
                        RegiszterPanel.SetControlValue("BEJELENT_JC", "Bejelentkezés")
                        RegiszterPanel.SetControlValue("REGISZTERSZAM", Right("00000" & RegisztrID, 5))
                        RegiszterPanel = NewForm.FindPanel("TORZSKARTON")
                        RegiszterPanel.SetControlValue("TORZSKART_KITOLT", datString)
                        ' The card's expiry is derived from today's fill date and the birth date,
                        ' and the field is left untouched when the calculation returns Nothing.
                        Dim torz_lejar = NucleusApplication.CalcTorzskartErv(datString, NewForm.GetControlValue("SZEMADAT", "SZUL_IDO"))
                        If torz_lejar IsNot Nothing Then
                            RegiszterPanel.SetControlValue("TORZSKART_LEJAR", torz_lejar)
                        End If
                        ' New Torzskarton content is built for the root, bound to the form and
                        ' used to fill its list views, workplace panel and base status panel
                        ' before the form is saved.
                        Dim Data As Torzskarton = New Torzskarton(Root, True)
                        NewForm.Content = Data
                        PopulateTorzskartonListViews(Data, NewForm, Root, RecID)
                        Data.SetMunkahely(NewForm.FindPanel("MUNKAHELY"), 1)
                        Data.SetStatuszLap(NewForm.FindPanel("ALAPSTATUSZ"), Nothing, Nothing, "", Nothing)
                        NucleusApp.DBConn.RunSqlCmd("Delete From Kartonok WHERE RecordID=" & Root)
                        ' Saving runs after the Kartonok row whose RecordID equals Root has been
                        ' deleted. Initialized is called only after the save.
                        SaveForm(NewForm, Nothing, Nothing, True)
                        NewForm.Initialized()
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Adds the selected DIAGNOZIS row to the patient's diagnoses of type tip. Type "A" is worded
    ''' as kórelőzmények; every other type keeps the krónikus betegségek wording. Nothing happens if
    ''' the panel has no DIAGNOZIS list.
    ''' </summary>
    Private Sub AddDiag(ByVal tPanel As nedFormPanel, ByVal tip As String)
        Dim DiagList As nedListView
        DiagList = tPanel.FindListView("DIAGNOZIS")
        Dim kort_tipus As String = "krónikus betegségek"
        Dim ActiveForm As nedForm = tPanel.FindForm()
        If DiagList IsNot Nothing Then
            If tip = "A" Then kort_tipus = "kórelőzmények"
            If DiagList.SelectedItems.Count > 0 Then
                ' The BNO code is read from subitem 2 of the first selected row, and the patient
                ' root comes from the form's ExtraID.
                Dim BNO As String = DiagList.SelectedItems(0).SubItems(2).Text
                Dim Root As Long = ActiveForm.ExtraID
                ' Diag.IsExists blocks duplicates, so the same code and type are never saved twice
                ' for a root. The save also waits for the user's confirmation.
                If Not Diag.IsExists(Root, tip, BNO) Then
                    If NucleusApplication.ShowYesNoQuestion("Diagnózis rögzítés", "Biztos, hogy fel kívánja venni a kiválasztott diagnózist a " & kort_tipus & " közé?", ActiveForm) Then
                        Dim NewDiag As New Diag(tip, BNO) With {
                            .Felfedezve = DateTime.Today.ToString("yyyy.MM.dd")
                        }
                        NewDiag.Save(Root, 0L)
                        NucleusApplication.ShowInfo("A kiválasztott diagnózis hozzáadásra került a " & kort_tipus & " listához.", ActiveForm)
                        ' If a Törzskarton form for the same patient is open, its diagnosis list
                        ' is reloaded so the new entry shows without reopening it.
                        Dim FormID As Long = GetTorzsKartonIDbyRoot(ActiveForm.ExtraID)
                        Dim tForm As nedForm = NucleusApp.FormMgr.FindForm(FormManager.FormTypes.Torzskarton, FormID)
                        If tForm IsNot Nothing Then DirectCast(tForm.Content, Torzskarton).LoadDiags(Nothing, Nothing)
                    End If
                Else
                    NucleusApplication.ShowWarrning("A kiválasztott diagnózis már szerepel a " & kort_tipus & " között!", ActiveForm)
                End If
            Else
                NucleusApplication.ShowWarrning("BNO rögzítése", "Nincs kiválasztva diagnózis!", ActiveForm)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts care for the selected diagnosis by adding a row to the pending Gondozások table. It
    ''' refuses the BNO code if it is already pending in that table, or if it appears in a saved
    ''' care record that has no GOND_VEGE end date.
    ''' </summary>
    Private Sub GondozasbaVetel(ByVal tPanel As nedFormPanel)
        Dim DiagList As nedListView
        Dim GondData As nedTableView = Nothing
        Dim ActiveForm As nedForm = tPanel.FindForm()
        Dim GondPanel As nedFormPanel = ActiveForm.FindPanel("GONDOZASOK")
        DiagList = tPanel.FindListView("DIAGNOZIS")
        If DiagList IsNot Nothing Then
            If DiagList.SelectedItems.Count > 0 Then
                If GondPanel IsNot Nothing Then GondData = CType(GondPanel.GetControl("Gondozások", False), nedTableView)
                If GondData IsNot Nothing Then
                ' Subitem 3 of a pending row holds the BNO code, which is the same value taken
                ' from subitem 2 of the selected diagnosis.
                For Each listItem As ListViewItem In GondData.TableControl.Items
                    If listItem.SubItems(3).Text = DiagList.SelectedItems(0).SubItems(2).Text Then
                        MsgBox("A kiválasztott diagnózis már hozzá van adva az új gondozások listához!", MsgBoxStyle.Exclamation, "Gondozásba vétel")
                        Exit Sub
                    End If
                Next
                End If
                Dim GondList As DataTable = NucleusApplication.CreateGondozasokList(ActiveForm.ExtraID)
                If GondList IsNot Nothing Then
                    For Each Gond_rec As DataRow In GondList.Rows
                        ' Only the first five characters of DIAG are compared with the BNO code. A
                        ' closed record, with GOND_VEGE filled in, does not block a new care entry
                        ' for the same code.
                        If Gond_rec.Item("DIAG").ToString().Substring(0, 5) = DiagList.SelectedItems(0).SubItems(2).Text AndAlso Gond_rec.Item("GOND_VEGE").ToString() = "" Then
                            MsgBox("A kiválasztott diagnózis már szerepel a gondozások között és még nincs lezárva!", MsgBoxStyle.Exclamation, "Gondozásba vétel")
                            ' GondList is cleared and disposed before the early exit, because the
                            ' usual cleanup below is skipped on that path.
                            GondList.Clear()
                            GondList.Dispose()
                            Exit Sub
                        End If
                    Next
                    GondList.Clear()
                    GondList.Dispose()
                End If
                ' The dialog shows the GondKezd panel. The care code and start reason are read
                ' from it only when the user confirms with OK.
                Dim tDialog As PanelDialog = New PanelDialog("Gondozásba vétel", "GondKezd", 0, AddressOf CallBack, True, NucleusApp.GUI.KartScale, NucleusApp.GUI.DPIScale)
                If tDialog.ShowDialog() = DialogResult.OK Then
                    Dim tPanel1 As nedFormPanel = tDialog.GetDialogPanel
                    Dim GondKod As String = tPanel1.GetControlValue("GOND_KOD")
                    Dim GondKezd As String = tPanel1.GetControlValue("GOND_KEZD_OKA")
                    ' Seven columns hold today's date, the start reason, the care code, the BNO
                    ' code, the diagnosis name from subitem 1, and two blanks.
                    Dim newGond(6) As String
                    newGond(0) = DateAndTime.Today.ToString("yyyy.MM.dd")
                    newGond(1) = GondKezd
                    newGond(2) = GondKod
                    newGond(3) = DiagList.SelectedItems(0).SubItems(2).Text
                    newGond(4) = DiagList.SelectedItems(0).SubItems(1).Text
                    newGond(5) = ""
                    newGond(6) = ""
                    ' The row is added, and the confirmation message shown, only when the
                    ' diagnosis name is non-empty and the GONDOZASOK panel exists.
                    If newGond(4) <> "" AndAlso GondPanel IsNot Nothing Then
                        GondPanel.AddRowToListview("Gondozások", newGond)
                        MsgBox("A kiválasztott diagnózis a gondozásba vételi listához hozzáadásra került!", MsgBoxStyle.Information, "Gondozásba vétel")
                    End If
                End If
                tDialog.Dispose()
            Else
                NucleusApplication.ShowWarrning("Gondozásba vétel", "Nincs kiválasztva diagnózis!", ActiveForm)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lists the patient's active type-A prescriptions, those with Status 0 and no ToID, as drug
    ''' name, four dose columns and a remark. Only Data records whose RecordKey starts with "2" and
    ''' whose Record element has attributes produce a row.
    ''' </summary>
    Private Function CreateGyogyszerelesList(ByVal Root As Long) As DataTable
        Dim sql As String
        Dim ListData As DataTable = New DataTable
        sql = "SELECT RecordID FROM Receptek WHERE Root=" & Root & " AND Type='A' AND Status=0 AND ToID is null"
        Dim ReceptIDs As DataTable = NucleusApp.DBConn.RunSqlToTable(sql)
        If ReceptIDs IsNot Nothing Then
            ListData.Columns.Add("Gyógyszer", GetType(System.String))
            ListData.Columns.Add("Reggel", GetType(System.String))
            ListData.Columns.Add("Délben", GetType(System.String))
            ListData.Columns.Add("Este", GetType(System.String))
            ListData.Columns.Add("Lefekv.előtt", GetType(System.String))
            ListData.Columns.Add("Megjegyzés", GetType(System.String))
            For Each RecID As DataRow In ReceptIDs.Rows
                ' Each prescription id is looked up separately, and the query returns the
                ' RecordKey and the XML of that Data record.
                Dim rData As Object() = NucleusApp.DBConn.RunSqlToRow("SELECT RecordKey, XML FROM Data WHERE ID=" & RecID.Item("RecordID").ToString)
                If rData IsNot Nothing Then
                    If rData(0).ToString <> "" Then
                        If rData(0).ToString.Substring(0, 1) = "2" Then
                            Dim Atributes As Hashtable
                            Dim paTag, pnev, pjaverv, pdoz1, pdoz2, pdoz3, pdoz4, pmegy As String
                            Dim pdoza As String()
                            pmegy = ""
                            pjaverv = ""
                            paTag = ""
                            pdoz1 = ""
                            pdoz2 = ""
                            pdoz3 = ""
                            pdoz4 = ""
                            Atributes = XmlFunctions.GetXMLAttributes(rData(1), "Record")
                            If Atributes.Count > 0 Then
                                pnev = Atributes.Item("GYOGYSZER_NEV")
                                pjaverv = Atributes.Item("JAVERV")
                                paTag = Atributes.Item("DOZIS")
                                ' DOZIS is split on "-". For example, "1-0-1-0-x" gives the four
                                ' doses 1, 0, 1, 0 and the remark "x". With fewer than three parts
                                ' the whole DOZIS text goes to the remark column instead.
                                pdoza = paTag.Split(New [Char]() {"-"c})
                                If pdoza.Length > 2 Then
                                    pdoz1 = pdoza(0)
                                    pdoz2 = pdoza(1)
                                    pdoz3 = pdoza(2)
                                    If pdoza.Length > 3 Then
                                        pdoz4 = pdoza(3)
                                        If pdoza.Length > 4 Then pmegy = pdoza(4)
                                    End If
                                Else
                                    pmegy = paTag
                                End If
                                ' A JAVERV value longer than seven characters is reformatted with
                                ' dots, so "12345678" becomes "1234.56.78"; shorter values are
                                ' kept as they are.
                                If pjaverv.Length > 7 Then
                                    pjaverv = pjaverv.Substring(0, 4) & "." & pjaverv.Substring(4, 2) & "." & pjaverv.Substring(6, 2)
                                End If
                                ' A non-empty remark is padded with spaces to 22 characters, so
                                ' the appended validity text starts in the same column on every
                                ' row.
                                If pmegy <> "" And pmegy.Length < 22 Then pmegy = Left(pmegy & "                      ", 22)
                                If pjaverv <> "" Then
                                    pmegy = pmegy & "/Jav.érv.: " & pjaverv & "/"
                                End If
                                ListData.Rows.Add(pnev, pdoz1, pdoz2, pdoz3, pdoz4, pmegy)
                                Atributes.Clear()
                            End If
                        End If
                        rData = Nothing
                    End If
                End If
            Next
            ReceptIDs.Clear()
            ReceptIDs.Dispose()
        End If
        Return ListData
    End Function

    ''' <summary>
    ''' Reloads the full medication list of the examination sheet for the record RefID. The Nothing
    ''' argument leaves the choice of target control to VizsgalatiLap.
    ''' </summary>
    Private Sub UpdateAllGyogyszerList(ByVal VK As VizsgalatiLap, ByVal RefID As Long)
        VK.LoadAllGyogyszerLista(Nothing, RefID)
    End Sub

    ''' <summary>
    ''' Looks up the OLTASOK table view on the panel and lets the examination sheet fill it.
    ''' </summary>
    Private Sub LoadOltasList(ByVal VK As VizsgalatiLap, ByVal npanel As nedFormPanel)
        Dim TableView As nedTableView = npanel.GetControl("OLTASOK", False)
        VK.LoadOltasLista(TableView)
    End Sub

    Private Sub UpdateAkutGyogyszerList(ByVal VK As VizsgalatiLap)
        VK.LoadAkutGyogyszerLista(Nothing)
    End Sub

    ''' <summary>
    ''' Returns the patient's TáppénzesLap cards that opened or closed after the date years years
    ''' before today. There is one text line per card: "yyyy.MM.dd - yyyy.MM.dd", a tab, then the
    ''' BNO name and code.
    ''' </summary>
    Private Function CreateTPList(ByVal Root As Long, ByVal years As Integer) As String
        Dim Datum1 As String
        Dim ListData As String = ""
        Dim datum As DateTime
        Dim opened, closed As String
        Dim sql As String
        datum = DateAndTime.Today
        datum = datum.AddYears(-1 * years)
        ' The cutoff is formatted as yyyyMMdd, the same form as DateOpen and DateClose, so that
        ' string comparison in SQL follows date order.
        Datum1 = datum.ToString("yyyyMMdd")
        sql = "SELECT K.DateOpen, K.DateClose, D.XML from Kartonok K " &
                "Inner Join Data D ON K.RecordID = D.ID " &
                "WHERE K.ROOT  = " & Root & " " &
                "AND K.Type = 'TáppénzesLap' AND (K.DateOpen > '" & Datum1 & "' OR K.DateClose > '" & Datum1 & "') " &
                "ORDER BY K.DateOpen"
        Dim tappLaps As DataTable = NucleusApp.DBConn.RunSqlToTable(sql)
        If tappLaps IsNot Nothing Then
            For Each dr As DataRow In tappLaps.Rows
                ' DateOpen is cut into year, month and day by position, so it must hold at least
                ' eight characters.
                opened = dr("DateOpen")
                If IsDBNull(dr("DateClose")) Then
                    ' A card that is still open gets eight spaces as its close date, so the same
                    ' substring code prints blanks around the dots.
                    closed = "        "
                Else
                    closed = dr("DateClose")
                End If
                ListData = ListData & opened.Substring(0, 4) & "." & opened.Substring(4, 2) & "." & opened.Substring(6, 2) _
                  & " - " & closed.Substring(0, 4) & "." & closed.Substring(4, 2) & "." & closed.Substring(6, 2) _
                  & XmlFunctions.GetXMLAttributesFormatted(dr("XML"), "Record", vbTab & "{0} BNO kód: {1}", {"BNO_NEV", "BNO"}) _
                  & vbNewLine
            Next
            tappLaps.Clear()
            tappLaps.Dispose()
        End If
        Return ListData
    End Function

    ''' <summary>
    ''' Prints the prescription declaration for root and parent by one of two routes. When EGYSE is
    ''' enabled it goes through the RTF route; otherwise it asks for a copy count and prints on the
    ''' configured VPrinter. The Using block disposes the quantity dialog on both outcomes.
    ''' </summary>
    Private Sub PrintReceptNyilatkozat(ByVal root As Long, ByVal parent As Long)
        If NucleusApp.EGYSEEnabled Then
            ReceptPrintQueue.PrintRtfNyilatkozat(root, parent)
        Else
            Using QD As New PrintQty()
                If QD.ShowDialog() = DialogResult.OK Then
                    ReceptPrintQueue.RcptPrintQueue.PrintNyilatkozat(NucleusApp.AppConfig.VPrinter.PrinterName, 2009, NucleusApp.AppConfig.VPrinter.Landscape, NucleusApp.AppConfig.VPrinter.OffsetX, NucleusApp.AppConfig.VPrinter.OffsetY, NucleusApp.AppConfig.VPrinter.DoNotOverridePrinterPageSize, Convert.ToInt32(QD.Quantity.Value))
                End If
            End Using
        End If
    End Sub


    ''' <summary>
    ''' Prints a blank prescription with only the patient header filled in, in as many copies as the
    ''' user chooses. The person is loaded before the dialog opens, and the dialog is disposed
    ''' whether or not printing happens.
    ''' </summary>
    Private Sub PrintBiankoRecept(ByVal Root As Long)
        Dim PrintRcpt As telroZo.Nucleus.nedRecept.nedRecept
        Dim RcptQueue As ReceptPrintQueue
        Dim ptQty As PrintQty
        Dim oPerson As Person
        oPerson = Person.GetPerson(Root, True)
        ' The prescription is built with zero ids and empty values, so only the header set below
        ' carries data.
        PrintRcpt = New telroZo.Nucleus.nedRecept.nedRecept(0, 0, 0, Nothing, Nothing, "", "", NucleusApp.PuphaDBDate)
        ptQty = New PrintQty()
        RcptQueue = ReceptPrintQueue.RcptPrintQueue
        If ptQty.ShowDialog() = DialogResult.OK Then
            PrintRcpt.SetHeader(oPerson, "1")
            RcptQueue.PrintSingleRcpt(PrintRcpt, NucleusApp.AppConfig.VPrinter.PrinterName, 2009, NucleusApp.AppConfig.VPrinter.Landscape, NucleusApp.AppConfig.BoldRecept, NucleusApp.AppConfig.VPrinter.OffsetX, NucleusApp.AppConfig.VPrinter.OffsetY, Nothing, Nothing, NucleusApp.AppConfig.VPrinter.DoNotOverridePrinterPageSize, False, NucleusApp.ReceptHeader, Convert.ToInt32(ptQty.Quantity.Value))
        End If
        ' Disposing after the If ensures the quantity dialog is released even when the user
        ' cancels.
        ptQty.Dispose()
    End Sub

End Class
