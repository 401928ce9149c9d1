' Persists an open card form and keeps the patient's card records in step with it. SaveForm runs
' pre-save checks that can cancel the save, writes the root panel and then each other panel, and
' links sub-panels to the ids of rows written earlier. It then inserts or updates the Kartonok row
' that indexes the card and opens the next form for a new patient. The Update helpers write
' per-patient XML records for two special panels. The RefreshTorzskarton overloads refresh the
' patient's main card when that card's form is open.
Imports telroZo.Nucleus
Imports telroZo.Common.nedForms
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.FormManager
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.Common.DataModel.Kartonok
Imports telroZo.Nucleus.Common.WebFunctions
Imports telroZo.Nucleus.EESZT

Partial Public Class NucleusMD

    ''' <summary>
    ''' Saves the form: first the root panel, then the other panels in parent-before-child order. It
    ''' then registers the card in Kartonok and, for a new patient, closes the form and opens the
    ''' follow-up form picked by _CallerID. When a serial number cannot be generated, the save
    ''' stops and nothing is saved.
    ''' </summary>
    Private Sub SaveForm(ByVal oForm As nedForm, ByVal ToDateTime As String, ByVal SkipSerieGeneration As Boolean)
        Dim SerieGenerated As Boolean = False
        Dim RecSaveOK As Boolean = False
        Dim DataPraxis As Long = 0
        Dim DataRecID As Long = 0
        Dim DataPID As Long = 0
        Dim DocVersion As Integer = 0
        Dim oPanel As nedFormPanel = oForm.FindPanel(oForm.RootPanel)
        Dim oSub As nedFormPanel
        ' The TAJ table is checked before anything is written, so a TAJ that already has a ROOT
        ' row aborts the save with no changes.
        If oForm.Text = "Új saját beteg" And Not SerieGenerated Then
            Dim sTAJSzam As String = oForm.GetControlValue("SZEMADAT", "TAJSZAM")
            Dim oRoot = NucleusApp.DBConn.RunScalarQry($"SELECT ROOT FROM TAJ WHERE TAJ='{sTAJSzam?.Replace("'", "''")}'")
            If oRoot IsNot Nothing Then
                MsgBox("A megadott TAJ szám aktívan szerepel az adatbázisban! Az új karton elmentése nem lehetséges!", MsgBoxStyle.Exclamation, "Új beteg")
                Return
            End If
        ElseIf oPanel.Name = "ELLATASNAPLO" AndAlso DoTAJCheck AndAlso oPanel.GetControlValue("OEPFIN") = "True" Then
            oSub = oForm.FindPanel("OEPFINA")
            If oSub IsNot Nothing Then
                If oSub.RecordID = 0 Then
                    Dim sTaj As String = NucleusApp.DBConn.RunScalarQry($"SELECT TAJ FROM TAJ WHERE Root={oForm.ExtraID}")
                    If Person.TAJCheckCDV(sTaj, False) Then
                        If oSub.GetComboValue("TERKAT") = "1" Then
                            oSub.HideControl("_TAJELL", False)
                            NucleusApp.AppForms.TAJKonzol?.CheckTAJ(sTaj, oForm)
                        End If
                    End If
                End If
            End If
        End If
        ' For a new examination sheet with a Behivo base address, a fire-and-forget request is
        ' sent. The doubled braces leave literal {0} and {1} placeholders, matching the stamp
        ' number and patient id passed after them.
        If oForm.RecID = 0 AndAlso Not Behivo.Length = 0 AndAlso TypeOf oForm.Content Is VizsgalatiLap Then
            Dim vlap = CType(oForm.Content, VizsgalatiLap)
            Dim dBetegID = vlap.PersonalData.Regiszter
            AsyncGet("Beteghívó", $"{Behivo}serving?stamp={{0}}&patientid={{1}}", False, {NucleusApp.LoggedInUser.OrvosInfo.PecsetSzam, dBetegID})
        End If

        If NucleusApp.IsFemina AndAlso (oPanel.Name = "BETEGFORGNAPLO") AndAlso (oPanel.GetControlValue("ELL_TIP") = "Terhesgondozás") Then
            Dim oCont = oForm.FindPanel("TERHGOND")?.GetControl("VARHSZUL", False)
            If oCont IsNot Nothing Then
                ' A text shorter than 10 characters is not a full yyyy.MM.dd date, so the expected
                ' birth date is derived from the last menstruation date. If that is also short,
                ' the save is cancelled.
                If oCont.Text.Length < 10 Then
                    oCont = oForm.FindPanel("NGYINFO")?.GetControl("UTMENS", False)
                    If oCont IsNot Nothing Then
                        If oCont.Text.Length < 10 Then
                            NucleusApplication.ShowWarrning("Terhesgondozás", "Az utolsó menstruáció ideje hiányzik, ezért a szülés várható időpontja nem számolható.<br/>A nőgyógyászati információs panelen állítsa be az utolsó mentstruáció idejét!", oPanel.FindForm)
                            Return
                        Else
                            Dim dDatum As Date
                            ' The due date is the last menstruation date plus 280 days. If the
                            ' text does not parse, the field is left as it is and the save goes
                            ' on.
                            If Date.TryParse(oCont.Text, dDatum) Then oForm.SetControlValue("TERHGOND", "VARHSZUL", dDatum.AddDays(280).ToString("yyyy.MM.dd"))
                        End If
                    End If
                End If
            End If
        End If

        ' GenerateSerieNums is only tried for a root panel that has no record yet. A True result
        ' ends SaveForm here, before any panel is written.
        If Not SkipSerieGeneration Then
            If oPanel.RecordID = 0 Then SerieGenerated = GenerateSerieNums(oForm, oPanel)
            If SerieGenerated Then Return
        End If
        oForm.Content?.RootPanelChanged(False)
        If Not SerieGenerated Then
            Dim Fallback As Boolean = True
            ' ArrayList.Clone is a shallow copy, so removing panels from this work list leaves
            ' oForm.Panels untouched.
            Dim ElmentettPanelek As ArrayList = oForm.Panels.Clone
            ' The root panel is saved with no root or parent. Its returned id becomes DataRecID,
            ' the root and parent for the top-level panels below.
            DataRecID = NucleusApp.SavePanelToDB(oPanel, 0, 0)
            oSub = oForm.FindPanel("VIZSGADATOK")
            ' The & operator joins the two as text, so a DataRecID of 1234 and a WLIdx of 5 give
            ' "12345". It is only written to a VIZSGADATOK panel that has not been saved yet.
            Dim vizsgaID = DataRecID & WLIdx
            If oSub IsNot Nothing Then
                If oSub.RecordID = 0 Then oSub.SetControlValue("VIZSGID", vizsgaID)
            End If
            If Not ToDateTime Is Nothing Then
                DataModel.Data.UpdateCrea(DataRecID, ToDateTime)
            End If
            If oForm.RecID = 0 Then
                oForm.RecID = DataRecID
                oForm.Content?.UpdateId(DataRecID)
            End If
            oForm.Content?.SaveAll()

            ' The root is removed here so that neither loop below saves it a second time.
            ElmentettPanelek.Remove(oPanel)

            ' The loop walks from the end of the list, so removing the current item never shifts
            ' the items still to be visited.
            Dim iLast As Integer = ElmentettPanelek.Count - 1
            For iCnt = 0 To iLast
                Dim oFPanel = CType(ElmentettPanelek(iLast - iCnt), nedFormPanel)
                ' A panel without a RecordType is not stored as a record of its own. NGYINFO and
                ' CYTLELET go to their own stores, and every such panel leaves the work list.
                If oFPanel.RecordType = "" Then
                    Select Case oFPanel.Name
                        Case "NGYINFO"
                            UpdateNgyStat(oFPanel, oForm.ExtraID)
                        Case "CYTLELET"
                            UpdateCytoLelet(oFPanel, "cytores.tx", oForm.RecID)
                    End Select
                    ElmentettPanelek.Remove(oFPanel)
                Else
                    ' An existing panel is saved again with zero root and parent. A new panel
                    ' without a parent hangs directly under the root record.
                    If oFPanel.RecordID > 0 Then
                        NucleusApp.SavePanelToDB(oFPanel, 0, 0)
                        ElmentettPanelek.Remove(oFPanel)
                    Else
                        If oFPanel.ParentPanel = "" Then
                            NucleusApp.SavePanelToDB(oFPanel, DataRecID, DataRecID)
                            ElmentettPanelek.Remove(oFPanel)
                        End If
                    End If
                End If
            Next

            ' Only new child panels are left. Each pass saves those whose parent panel already has
            ' a RecordID, and another pass runs only if this one saved something. For a chain A to
            ' B to C, if C is visited before B gets an id, C waits for the next pass. Panels whose
            ' parent never gets an id stay unsaved when a pass saves nothing.
            Do While ElmentettPanelek.Count > 0 And Fallback
                Fallback = False

                iLast = ElmentettPanelek.Count - 1
                For iCnt = 0 To iLast
                    Dim oFPanel = CType(ElmentettPanelek(iLast - iCnt), nedFormPanel)

                    DataPID = oForm.FindPanel(oFPanel.ParentPanel).RecordID
                    If DataPID > 0 Then
                        NucleusApp.SavePanelToDB(oFPanel, DataRecID, DataPID)
                        ElmentettPanelek.Remove(oFPanel)
                        Fallback = True
                    End If
                Next
            Loop

            ElmentettPanelek.Clear()
            If NucleusApp.AppConfig.AskOnSave Then MsgBox("Az új és megváltozott adatok elmentésre kerültek", MsgBoxStyle.OkOnly, "Információ")
        End If

        'Karton változások logolása
        Dim CartonRecType As Object = ""
        Dim CartonDateClose As Object = ""
        Dim CartonDate As String
        ' The card date is yyyyMMdd. A ToDateTime is expected in the yyyy.MM.dd shape: characters
        ' 0–3, 5–6 and 8–9 are taken, so "yyyy.MM.dd hh:mm" becomes "yyyyMMdd".
        If ToDateTime Is Nothing Then
            CartonDate = Today.ToString("yyyyMMdd")
        Else
            CartonDate = ToDateTime.Substring(0, 4) & ToDateTime.Substring(5, 2) & ToDateTime.Substring(8, 2)
        End If
        ' The root panel decides which ids index the card: DataRecID is the patient root, DataPID
        ' the card's own record and DataPraxis the practice. CartonRecType is the Kartonok type.
        ' RecSaveOK allows the EESZT send further down.
        Select Case oPanel.Name
            Case "REGISZTER"
                DataRecID = oPanel.RecordID
                oSub = oForm.FindPanel("TORZSKARTON")
                DataPID = oSub.RecordID
                oSub = oForm.FindPanel("SZEMADAT")
                If oSub IsNot Nothing And oForm.Text = "Új saját beteg" Then
                    Dim sTajSzam As String = oSub.GetControlValue("TAJSZAM")
                    ' "000 000 000" is not stored in the TAJ table.
                    If Not sTajSzam = "000 000 000" Then
                        NucleusApp.DBConn.RunSqlCmd($"INSERT INTO TAJ (ROOT, TAJ) VALUES({DataRecID},'{sTajSzam?.Replace("'", "''")}')")
                    End If
                End If
                ' Patients aged 14 or under get the child type. Otherwise "1 - Férfi" selects the
                ' male type and any other value the female type.
                If DataModel.Person.CalcEletkor(oSub.GetControlValue("SZUL_IDO"), DataModel.DateIntervals.Years) <= 14 Then
                    CartonRecType = "Törzskarton_GY"
                Else
                    If oSub.GetControlValue("NEM") = "1 - Férfi" Then
                        CartonRecType = "Törzskarton_FI"
                    Else
                        CartonRecType = "Törzskarton_NO"
                    End If
                End If
            Case "BETEGFORGNAPLO"
                DataPID = oPanel.RecordID
                DataRecID = oForm.ExtraID
                ' The practice comes from the panel's Tag when one is set, else from the logged-in
                ' user.
                If oPanel.Tag Is Nothing Then
                    DataPraxis = NucleusApp.LoggedInUser.Praxis
                Else
                    DataPraxis = oPanel.Tag
                End If
                CartonRecType = "VizsgalatiLap"
                ' The documents panel is re-parented to this card so that documents attach to the
                ' saved record.
                oSub = oForm.FindPanel("DOKUMENTUMOK")
                If oSub IsNot Nothing Then
                    oSub.RecordParent = DataPID
                    oSub.RecordRoot = DataRecID
                End If
                DocVersion = NucleusApp.VizsgLapVersion
                RecSaveOK = True
            Case "ELLATASNAPLO"
                DataPID = oPanel.RecordID
                DataRecID = oForm.ExtraID
                If oPanel.Tag Is Nothing Then
                    DataPraxis = NucleusApp.LoggedInUser.Praxis
                Else
                    DataPraxis = oPanel.Tag
                End If
                If oForm.FindPanel("VIZSGADATOK") Is Nothing Then
                    CartonRecType = "ELLATAS1"
                Else
                    CartonRecType = "CTMR"
                End If
                oSub = oForm.FindPanel("DOKUMENTUMOK")
                If oSub IsNot Nothing Then
                    oSub.RecordParent = DataPID
                    oSub.RecordRoot = DataRecID
                End If
                RecSaveOK = True
            Case "ESETNAPLO"
                DataPID = oPanel.RecordID
                DataRecID = oForm.ExtraID
                If oForm.FindPanel("KEZELESEK") Is Nothing Then
                    CartonRecType = "PATO1"
                Else
                    CartonRecType = "FIZIO1"
                    ' With the dots stripped, a yyyy.MM.dd end date becomes 8 characters. That
                    ' length is what lets the DateClose update below run on later saves.
                    CartonDateClose = oPanel.GetControlValue("TAVDAT").Replace(".", "")
                End If
                If oPanel.Tag Is Nothing Then
                    DataPraxis = NucleusApp.LoggedInUser.Praxis
                Else
                    DataPraxis = oPanel.Tag
                End If
                oSub = oForm.FindPanel("CSATOLMANYOK")
                If oSub IsNot Nothing Then
                    oSub.RecordParent = DataPID
                    oSub.RecordRoot = DataRecID
                    Dim ve = CType(oForm.Content, VizsgalatiLap)
                    ' The attachment list is reloaded now that the panel points at the saved card.
                    ve?.LoadDokumentumok(oSub.GetControl("_DOKUMENTUMOK", False), "")
                End If
                RecSaveOK = True
            Case "SZURNAPLO"
                DataPID = oPanel.RecordID
                DataRecID = oForm.ExtraID
                CartonRecType = "SZURES1"
                oSub = oForm.FindPanel("DOKUMENTUMOK")
                If oSub IsNot Nothing Then
                    oSub.RecordParent = DataPID
                    oSub.RecordRoot = DataRecID
                End If
            ' SZURNAPLO and NOVERNAPLO leave DataPraxis at 0 and RecSaveOK False, so their
            ' Kartonok row gets practice 0 and no EESZT send happens.
            Case "NOVERNAPLO"
                DataPID = oPanel.RecordID
                DataRecID = oForm.ExtraID
                CartonRecType = "Nővérnapló"
        End Select
        ' A Kartonok row is inserted only once per card record. A later save can only set
        ' DateClose, and only with an 8-character close date.
        Dim kartonExists = NucleusApp.DBConn.RunScalarQry($"SELECT 1 FROM Kartonok WHERE RecordID={DataPID}")
        If kartonExists Is Nothing Then
            NucleusApp.DBConn.RunSqlCmd($"INSERT INTO Kartonok (RecordID, ROOT, Type, DateOpen, ExtraID) VALUES({DataPID},{DataRecID},'{CartonRecType}', '{CartonDate.Replace("'", "''")}',{DataPraxis})")
            ' The ACL entry, the calendar refresh and the EESZT step all happen only on the first
            ' save of a card.
            NucleusApp.AddACL(DataPID, DocVersion)
            If Not NucleusApp.AppForms.Naptar Is Nothing Then
                CType(NucleusApp.AppForms.Naptar, NaptarForm).RefreshForgNaplo()
            End If
            ' Every branch hides _EESZT. The card is queued for EESZT, and _EKAT shown, only when
            ' EESZT is enabled, is forced or ticked, and the root panel type set RecSaveOK.
            If EESZTFunctions.EESZTEnabled(False) Then
                If Me.EESZTForcedUse OrElse oPanel.CBStat("_EESZT") Then
                    If RecSaveOK Then
                        oPanel.HideControl("_EESZT", True)
                        EESZTQueueKatSend(DataPID)
                        oPanel.HideControl("_EKAT", False)
                    Else
                        oPanel.HideControl("_EESZT", True)
                    End If
                Else
                    oPanel.HideControl("_EESZT", True)
                End If
            Else
                oPanel.HideControl("_EESZT", True)
            End If
        ElseIf CartonDateClose.Length = 8 Then
            NucleusApp.DBConn.RunSqlCmd($"UPDATE Kartonok SET DateClose='{CartonDateClose.Replace("'", "''")}' WHERE RecordID={DataPID}")
        End If
        ' Only these two root panels refresh the patient's main card list views after saving.
        If oPanel.Name = "BETEGFORGNAPLO" Or oPanel.Name = "NOVERNAPLO" Then
            RefreshTorzskarton(DataRecID)
        End If
        If oForm.Text = "Új saját beteg" And Not SerieGenerated Then
            oSub = oForm.FindPanel("SZEMADAT")
            Dim o = oSub.GetControl("_ECARDBUTTON", False)
            ' When the e-card button's Tag holds a Long record id, that record is re-linked to the
            ' new patient root.
            If TypeOf o.Tag Is Long Then DataModel.Data.Recouple(CType(o.Tag, Long), DataRecID, DataRecID)
            NucleusApp.FormMgr.CloseForm(oForm)
            ' After a new patient is saved, _CallerID picks the form to open next. Any other value
            ' opens the patient's main card by its TORZSKARTON record id.
            If DataRecID > 0 Then
                Select Case _CallerID
                    Case 301
                        UjVizsgalatiLap(DataRecID, Nothing, Nothing)
                    Case 302
                        UjEllatas(DataRecID, "CTMR", Nothing)
                    Case 303
                        UjEllatas(DataRecID, "ELLATAS1", Nothing)
                    Case 304
                        Dim vLap As Object = New VizsgalatiLap(0, DataRecID)
                        vLap.UjKomplSzures("SZURES1")
                    Case 320
                        UjEset(DataRecID, "PATO1", Nothing)
                    Case 321
                        UjEset(DataRecID, "FIZIO1", Nothing)
                    Case Else
                        OpenKarton(DataPID)
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stores the LELET text control's content as an XML record of type rectype under root. Nothing
    ''' is written when the control is not a TXControl or has not changed. The record is added on
    ''' first save and updated on later ones, found by root and type.
    ''' </summary>
    Private Sub UpdateCytoLelet(ByVal panel As nedFormPanel, ByVal rectype As String, ByVal root As Long)
        Dim tCtrl = panel.GetControl("LELET", False)
        If TypeOf tCtrl Is TXControl Then
            Dim tx = CType(tCtrl, TXControl)
            If Not tx.HasChanged Then Exit Sub
            Dim RecID = NucleusApp.DBConn.GetRecordID($"Root={root} AND RecordType='{rectype}'")
            If RecID = 0 Then
                NucleusApp.DBConn.RunSqlAddRecord(rectype, 1, "Cyto", root, root, tx.CreateXML)
            Else
                NucleusApp.DBConn.RunSqlUpdtRecord(RecID, rectype, 1, "Cyto", root, root, tx.CreateXML)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps one NgyStat record per patient root. Each combo field is stored twice: its control
    ''' value under its own name and its combo value under the name with an underscore prefix.
    ''' </summary>
    Private Sub UpdateNgyStat(ByVal panel As nedFormPanel, ByVal root As Long)
        Dim resXML = NucleusApp.DBConn.GetDataXML($"Root={root} AND RecordType='NgyStat'")
        Dim Xml As New DataModel.DataXml(resXML)
        ' An empty "<Record />" result means the patient has no NgyStat record yet, so it is added
        ' rather than updated.
        Dim AddNew As Boolean = Xml.XML = "<Record />"
        Xml.Add("CIKLJEL", panel.GetControlValue("CIKLJEL"))
        Xml.Add("_CIKLJEL", panel.GetComboValue("CIKLJEL"))
        Xml.Add("CIKLSZ", panel.GetControlValue("CIKLSZ"))
        Xml.Add("ANTCP", panel.GetControlValue("ANTCP"))
        Xml.Add("_ANTCP", panel.GetComboValue("ANTCP"))
        Xml.Add("FOGMZGTL", panel.GetControlValue("FOGMZGTL"))
        Xml.Add("HORMP", panel.GetControlValue("HORMP"))
        Xml.Add("_HORMP", panel.GetComboValue("HORMP"))
        Xml.Add("HORMSZ", panel.GetControlValue("HORMSZ"))
        Xml.Add("IUDDatum", panel.GetControlValue("IUDDatum"))
        If AddNew Then
            NucleusApp.DBConn.RunSqlAddRecord("NgyStat", 1, "Nőgyógyászati státusz", root, root, Xml.XML)
        Else
            ' An existing record is rewritten only when the added values changed it.
            If Xml.HasChanged Then DataModel.Data.Update(root, "NgyStat", Xml.XML)
        End If
    End Sub

    ''' <summary>
    ''' Finds the patient's main card (a Törzskarton type or AmbulansBetegKarton) in Kartonok. If
    ''' that card's form is open, its named panel is repopulated from NewXML. A RootID of 0 or less,
    ''' a card that is not open or a missing panel makes it do nothing.
    ''' </summary>
    Private Sub RefreshTorzskarton(ByVal RootID As Long, ByVal PanelName As String, ByVal NewXML As String)
        Dim tCartonRecID As Long = 0
        If RootID > 0 Then tCartonRecID = NucleusApp.DBConn.RunScalarQry($"SELECT RecordID FROM Kartonok WHERE ROOT={RootID} AND (Type like 'Törzskarton%' OR Type = 'AmbulansBetegKarton')")
        If tCartonRecID > 0 Then
            Dim thisform = NucleusApp.FormMgr.FindForm(FormTypes.Kartonok, tCartonRecID)
            If thisform Is Nothing Then Exit Sub
            Dim thatform = thisform.FindPanel(PanelName)
            If thatform Is Nothing Then Exit Sub
            thatform.PopulatePanel(NewXML)
        End If
    End Sub

    ''' <summary>
    ''' Refreshes the list views of the patient's main card after a visit or nurse log has been
    ''' saved. It uses the same Kartonok lookup, and nothing happens unless the card's form is open.
    ''' </summary>
    Private Sub RefreshTorzskarton(ByVal RootID As Long)
        Dim tCartonRecID As Long = 0
        ' If no row matches, the scalar is Nothing, which converts to 0 for a Long, so no form
        ' lookup follows.
        If RootID > 0 Then tCartonRecID = NucleusApp.DBConn.RunScalarQry("SELECT RecordID FROM Kartonok WHERE ROOT=" & RootID & " AND (Type like 'Törzskarton%' OR Type = 'AmbulansBetegKarton')")
        If tCartonRecID > 0 Then
            Dim testform = CType(NucleusApp.FormMgr.FindForm(FormTypes.Kartonok, tCartonRecID), nedForm)
            If Not testform Is Nothing Then
                PopulateTorzskartonListViews(testform.Content, testform, RootID, tCartonRecID)
            End If
        End If
    End Sub
End Class
