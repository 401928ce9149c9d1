' Saves a patient form and its nested panels to the database, registers the matching card row, and
' separately prints a nursing log report. SaveForm first refuses new-patient forms whose TAJ
' already belongs to an active, outpatient or deceased person, and may hand over to
' re-registration instead. It then saves the root panel, then child panels in repeated passes
' until each parent has a record ID. Next it picks the root and content record IDs and a card type
' from the root panel's name, and inserts or updates the Kartonok row. PrintApolasiNaplo reads the
' nursing log cards of one root in a date range and lays them out as an RTF table spread over as
' many report pages as needed.
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.XmlFunctions

Partial Public Class NucleusGP

    ''' <summary>
    ''' Todate is a yyyyMMdd string or Nothing, and ExcTime is the time appended to it. If Todate
    ''' differs from today, the root record's creation stamp is rewritten, and Todate becomes the
    ''' card's DateOpen. Err is only set by serial number generation, and once set it blocks every
    ''' save step below.
    ''' </summary>
    Private Sub SaveForm(oForm As nedForm, Todate As String, ExcTime As String, SkipSerieGeneration As Boolean)
        Dim Err As Boolean = False
        Dim SeriesCreated As Boolean = False
        Dim ContentRecID As Long = 0, PanelRecID As Long = 0, ParentRecID As Long = 0
        Dim RefID As Long = 0, n_mszNaploId As Long = 0

        Cursor.Current = Cursors.WaitCursor

        Dim rootPanel As nedFormPanel
        ' The root panel's Name drives every branch below, from the sick-pay checks to the choice
        ' of card type.
        rootPanel = oForm.FindPanel(oForm.RootPanel)

        ' Matching is by the exact window title, so only the two new-patient forms go through the
        ' duplicate TAJ check.
        If (oForm.Text = "Új saját beteg" Or oForm.Text = "Új ambuláns beteg") And Not Err Then
            ' ellenőrizz a TAJ számot!
            Dim TAJSZAM As String = oForm.GetControlValue("SZEMADAT", "TAJSZAM")
            Dim sSzulIdo As String = oForm.GetControlValue("SZEMADAT", "SZUL_IDO")
            Dim SzulIdo As Date
            Date.TryParse(sSzulIdo, SzulIdo)
            ' If TryParse fails, SzulIdo stays at Date.MinValue, which is earlier than 120 years
            ' ago, so an unparsable date is refused as well as any text shorter than 10
            ' characters.
            If sSzulIdo.Length < 10 Or SzulIdo < Today.AddYears(-120) Then
                MsgBox("A születési dátum nem megfelelő! Az új karton elmentése nem lehetséges!", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Új beteg")
                Exit Sub
            End If

            ' A positive ID means a person with this TAJ already exists; zero lets the new card be
            ' saved.
            Dim l_PersonID As Long = DataModel.Person.GetID(TAJSZAM)
            If l_PersonID > 0 Then
                Dim XmlData As String = NucleusApp.DBConn.GetDataXML($"ID={l_PersonID}")
                ' A person already stored as an outpatient is never duplicated: the own-patient
                ' form points to a separate function, and the outpatient form is refused.
                If GetXMLAttribute(XmlData, "REGISZTERSZAM") = "Ambuláns" Then
                    ' ha ambuláns, akkor nem vehet fel saját beteget, hanem újra kell gondolnia!
                    If oForm.Text = "Új saját beteg" Then
                        MsgBox("Ambuláns beteg saját betegként való felvételéhez használja a törzslapon található ""Felvétel saját betegnek"" funkciót!", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Új beteg")
                        Exit Sub
                    Else
                        MsgBox("A megadott TAJ szám aktívan szerepel az adatbázisban! Az új karton elmentése nem lehetséges!", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Új beteg")
                        Exit Sub
                    End If
                Else
                    ' An empty _KIJELENT_JC means the person is still registered, so saving is
                    ' refused. A value of "3" is refused with the deceased message. Any other
                    ' value refuses nothing on the outpatient form, which continues and saves a
                    ' new card.
                    Dim Kijelent_JC As String = GetXMLAttribute(XmlData, "_KIJELENT_JC")
                    If String.IsNullOrEmpty(Kijelent_JC) Then
                        ' nincs kijelentve, nem lehet újat rögzíteni!
                        MsgBox("A megadott TAJ szám aktívan szerepel az adatbázisban! Az új karton elmentése nem lehetséges!", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Új beteg")
                        Exit Sub
                    Else
                        If Kijelent_JC = "3" Then
                            ' elhunytként szerepel, ebben az esetben sem rögzíthet!
                            MsgBox("A megadott TAJ szám tulajdonosa elhunytként szerepel az adatbázisban! Az új karton elmentése nem lehetséges!", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Új beteg")
                            Exit Sub
                        Else
                            ' ha saját beteget rögzít, akkor felajánlja neki, hogy bejelentkezhet ezzel a beteggel!
                            If oForm.Text = "Új saját beteg" Then
                                If MsgBox("A megadott TAJ szám tulajdonosa már szerepel az adatbázisban kijelentkezett státusszal. Biztos, hogy újra bejelentkezteti a beteget?", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
                                    ' bejelenti a személyt!
                                    NucleusApp.FormMgr.CloseForm(oForm)
                                    Ujrafelvétel(l_PersonID)
                                    Exit Sub
                                Else
                                    Exit Sub
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        ' OrElse means TPChecks runs only for sick-pay logs; if it fails, nothing on the form is
        ' saved.
        If rootPanel.Name <> "TAPPENZNAPLO" OrElse DataModel.Kartonok.TappenzLap.TPChecks(oForm, rootPanel) Then
            ' Serial numbers are generated only for a root record not yet stored (RecordID 0). A
            ' failure sets Err, which skips all saving below.
            If Not SkipSerieGeneration And rootPanel.RecordID = 0 Then
                Dim GeneratedSerieNum As String = ""
                Err = Not NucleusApp.GenerateSerieNums(rootPanel, GeneratedSerieNum)

                If Not Err AndAlso rootPanel.Name = "BETEGFORGNAPLO" Then
                    ' elmentjük a kiindulási helyzetet
                    PrevELLHELY = CStr(IIf(rootPanel.GetComboValue("ELL_HELY") = "3", "3", "1"))
                    ' The TAJ is looked up by the form's ExtraID. The insurance check runs only
                    ' for TERKAT "01", and the null-conditional call skips it when no TAJ console
                    ' is open.
                    Dim _TAJ As String = CStr(NucleusApp.DBConn.RunScalarQry($"SELECT TAJ FROM TAJ WHERE Root={oForm.ExtraID}"))
                    If Not String.IsNullOrEmpty(_TAJ) AndAlso rootPanel.GetComboValue("TERKAT") = "01" Then
                        ' előkészítjük a biztosítás ellenőrzést!
                        rootPanel.HideControl("_TAJELL", False)
                        NucleusApp.AppForms.TAJKonzol?.CheckTAJ(_TAJ, oForm)
                    End If
                End If
            End If
            If rootPanel.Name = "REGISZTER" And rootPanel.RecordID > 0 Then
                ' ha a regisztert mentjük, akkor lehet, hogy a kijelentés dátumát módosítottuk, ilyenkor a változás csak a beteg adaton változik, tehát oda kell mentenünk a kijelentés dátumát!
                Dim Kijelent_Ido As String = rootPanel.GetControlValue("KIJELENT_IDO")
                ' Dots are stripped before the deregistration is written, so a yyyy.MM.dd value is
                ' passed as yyyyMMdd.
                If Kijelent_Ido.Length > 0 Then
                    ' a kijelentést frissíteni kell!
                    DataModel.Kartonok.Torzskarton.Kijelentes(rootPanel.RecordID, Kijelent_Ido.Replace(".", ""), False)
                End If
            End If

            oForm.Content?.RootPanelChanged(False)
            If Not Err Then
                Dim FirstRoundSaved As Boolean = True
                ' frissítjük az összes panelt mivel módosult a root panel
                Dim a_Panels As ArrayList = CType(oForm.Panels.Clone, ArrayList)
                ' The root is saved first; its returned ID becomes the root and parent for the
                ' top-level child panels.
                PanelRecID = NucleusApp.SavePanelToDB(rootPanel, 0, 0)
                If Todate IsNot Nothing Then
                    ' The comparison only works if Todate uses the same yyyyMMdd format as today's
                    ' date string.
                    If Todate <> Today.ToString("yyyyMMdd") Then
                        ' ha a karton nem a mai keltező, akkor módosítjuk a dátumokat is!
                        DataModel.Data.UpdateCrea(PanelRecID, $"{Todate} {ExcTime}")
                    End If
                End If

                ' A new form takes over the root record's ID, and Content is told about it before
                ' SaveAll runs.
                If oForm.RecID = 0 Then
                    oForm.RecID = PanelRecID
                    oForm.Content?.UpdateId(PanelRecID)
                End If
                oForm.Content?.SaveAll()

                ' The loop walks from the last index down, so removing the current item never
                ' shifts an item not yet visited. Panels with an empty RecordType are dropped
                ' unsaved. Already stored panels are resaved in place, and panels without a parent
                ' are attached to the root.
                a_Panels.Remove(rootPanel)
                Dim LastIndex As Integer = a_Panels.Count - 1
                For i As Integer = 0 To LastIndex
                    Dim oPanel As nedFormPanel = CType(a_Panels(LastIndex - i), nedFormPanel)
                    If oPanel.RecordType = "" Then
                        a_Panels.Remove(oPanel)
                    ElseIf oPanel.RecordID > 0 Then
                        NucleusApp.SavePanelToDB(oPanel, 0, 0)
                        a_Panels.Remove(oPanel)
                    ElseIf oPanel.ParentPanel = "" Then
                        NucleusApp.SavePanelToDB(oPanel, PanelRecID, PanelRecID)
                        a_Panels.Remove(oPanel)
                    End If
                Next

                ' Each pass saves the panels whose parent panel now reports a RecordID above zero,
                ' and the loop stops after a pass that saves nothing. Example: for B under
                ' top-level A and C under B, A is saved in the first loop; the first pass visits C
                ' (parent B still 0) and skips it, then saves B; the second pass saves C.
                While a_Panels.Count > 0 And FirstRoundSaved
                    FirstRoundSaved = False
                    LastIndex = a_Panels.Count - 1
                    For i As Integer = 0 To LastIndex
                        'Kimentjük az utolsótól indulva, hogy ne ciklikus legyen
                        Dim oPanel As nedFormPanel = CType(a_Panels(LastIndex - i), nedFormPanel)
                        ParentRecID = oForm.FindPanel(oPanel.ParentPanel).RecordID
                        If ParentRecID > 0 Then
                            NucleusApp.SavePanelToDB(oPanel, PanelRecID, ParentRecID)
                            a_Panels.Remove(oPanel)
                            FirstRoundSaved = True
                        End If
                    Next
                End While
                ' Panels whose parent never got an ID are left unsaved here and simply dropped.
                a_Panels.Clear()


                If NucleusApp.AppConfig.AskOnSave Then MsgBox("Az új és megváltozott adatok elmentésre kerültek", MsgBoxStyle.OkOnly, "Információ")

                Dim TerKat As String = "", DateOpen As String
                If Todate Is Nothing Then
                    DateOpen = Today.ToString("yyyyMMdd")
                Else
                    DateOpen = Todate
                End If
                Dim refpanel As nedFormPanel
                ' Each branch sets PanelRecID (the patient root), ContentRecID (the card record)
                ' and TerKat (the card type written to Kartonok). For log panels, the root comes
                ' from the form's ExtraID rather than the panel.
                Select Case rootPanel.Name
                    Case "AMB_BETEG_KARTON" 'ambuláns
                        ' For an outpatient card, the root and the content are the same record.
                        PanelRecID = rootPanel.RecordID
                        ContentRecID = rootPanel.RecordID
                        refpanel = oForm.FindPanel("SZEMADAT")
                        If Not refpanel Is Nothing And oForm.Text = "Új ambuláns beteg" Then
                            Dim _TAJ As String = refpanel.GetControlValue("TAJSZAM")
                            ' No TAJ row is written for an empty value, for "000 000 000" or for
                            ' numbers starting with 6, 7 or 8.
                            If Not String.IsNullOrEmpty(_TAJ) AndAlso _TAJ <> "000 000 000" AndAlso _TAJ.Substring(0, 1) <> "6" AndAlso _TAJ.Substring(0, 1) <> "7" AndAlso _TAJ.Substring(0, 1) <> "8" Then
                                NucleusApp.DBConn.RunSqlCmd("INSERT INTO TAJ (ROOT, TAJ) VALUES(" & PanelRecID & ",'" & _TAJ.Replace("'", "''") & "')")
                            End If
                        End If
                        TerKat = "AmbulansBetegKarton"

                    Case "REGISZTER" 'saját
                        PanelRecID = rootPanel.RecordID
                        refpanel = oForm.FindPanel("TORZSKARTON")
                        ' For an own patient, the card content is the TORZSKARTON panel's record,
                        ' while the root is the register record.
                        ContentRecID = refpanel.RecordID
                        refpanel = oForm.FindPanel("SZEMADAT")
                        If Not refpanel Is Nothing And oForm.Text = "Új saját beteg" Then
                            Dim _TAJ As String = refpanel.GetControlValue("TAJSZAM")
                            If Not String.IsNullOrEmpty(_TAJ) AndAlso _TAJ <> "000 000 000" AndAlso _TAJ.Substring(0, 1) <> "6" AndAlso _TAJ.Substring(0, 1) <> "7" AndAlso _TAJ.Substring(0, 1) <> "8" Then
                                NucleusApp.DBConn.RunSqlCmd("INSERT INTO TAJ (ROOT, TAJ) VALUES(" & PanelRecID & ",'" & _TAJ.Replace("'", "''") & "')")
                            Else
                                ' An own patient without a usable TAJ gets "00000000" as the
                                ' card's opening date.
                                DateOpen = "00000000"
                            End If
                        End If
                        ' Age in whole years picks the type: 14 or under gives the _GY type,
                        ' otherwise NEM "1 - Férfi" gives _FI and any other value gives _NO. For
                        ' example, age 15 with another NEM value gives Törzskarton_NO.
                        Select Case DataModel.Person.CalcEletkor(refpanel.GetControlValue("SZUL_IDO"), DataModel.DateIntervals.Year)
                            Case <= 14
                                TerKat = "Törzskarton_GY"
                            Case Else
                                If refpanel.GetControlValue("NEM") = "1 - Férfi" Then
                                    TerKat = "Törzskarton_FI"
                                Else
                                    TerKat = "Törzskarton_NO"
                                End If
                        End Select

                    Case "BETEGFORGNAPLO"
                        ContentRecID = rootPanel.RecordID
                        PanelRecID = oForm.ExtraID
                        TerKat = "VizsgalatiLap"

                        ' SeriesCreated becomes true only here, when the exam sheet's TAJ is not
                        ' nine zeros; it gates the EESZT steps after the Kartonok insert.
                        SeriesCreated = DirectCast(oForm.Content, DataModel.Kartonok.VizsgalatiLap).PersonalData.TAJ <> "000000000"


                        Dim _Documents As nedFormPanel = oForm.FindPanel("DOKUMENTUMOK")
                        If _Documents IsNot Nothing Then
                            ' The attachment panel is re-pointed to the saved card and root, so
                            ' documents attach to the stored records.
                            _Documents.RecordParent = ContentRecID
                            _Documents.RecordRoot = PanelRecID
                        End If

                    Case "NOVERNAPLO"
                        ContentRecID = rootPanel.RecordID
                        PanelRecID = oForm.ExtraID
                        TerKat = "Nővérnapló"

                    Case "ERENDELES"
                        ContentRecID = rootPanel.RecordID
                        PanelRecID = oForm.ExtraID
                        TerKat = "ERendelés"

                    Case "LABORNAPLO"
                        ContentRecID = rootPanel.RecordID
                        PanelRecID = oForm.ExtraID
                        TerKat = "Kislabor"

                    Case "SZURNAPLO"
                        ' itt meg kell oldani az időpont és dátum konverziót!
                        Dim SzurDat As String = rootPanel.GetControlValue("SZURDAT")
                        ' The screening date replaces DateOpen with its dots removed, and the
                        ' content record's creation stamp is set to that date plus SZURTIME.
                        DateOpen = SzurDat.Replace(".", "")
                        ContentRecID = rootPanel.RecordID
                        PanelRecID = oForm.ExtraID
                        TerKat = "SZURES1"
                        DataModel.Data.UpdateCrea(ContentRecID, $"{SzurDat} {rootPanel.GetControlValue("SZURTIME")}")


                        Dim _Documents As nedFormPanel = oForm.FindPanel("CSATOLMANYOK")
                        If _Documents IsNot Nothing Then
                            _Documents.RecordParent = ContentRecID
                            _Documents.RecordRoot = PanelRecID
                            ' The document list is reloaded through the content cast to
                            ' VizsgalatiLap, now that the panel points to the saved records.
                            CType(oForm.Content, DataModel.Kartonok.VizsgalatiLap).LoadDokumentumok(CType(_Documents.GetControl("_DOKUMENTUMOK", False), nedTableView), "")
                        End If

                    Case "TAPPENZNAPLO"
                        ContentRecID = rootPanel.RecordID
                        PanelRecID = oForm.ExtraID
                        ' A numeric Param becomes RefID. RefID is stored as the card's ExtraID,
                        ' and a positive value selects the _GY sick-pay type.
                        If IsNumeric(rootPanel.Param) Then
                            RefID = CLng(rootPanel.Param)
                        Else
                            RefID = 0
                        End If

                        Dim sTPDat As String = rootPanel.GetControlValue("TP_DATUM")
                        DateOpen = sTPDat.Replace(".", "")
                        If NucleusApp.GlobalOptions.AutAddBno Then
                            ' When automatic BNO adding is on and NAPLOID parses, the BNO is added
                            ' to the diagnosis list of the open log form with that ID, if there is
                            ' one.
                            If Long.TryParse(rootPanel.GetControlValue("NAPLOID"), n_mszNaploId) Then
                                Dim oFrm As nedForm = CType(NucleusApp.FormMgr.FindForm(FormManager.FormTypes.Kapcsolo_Napló, n_mszNaploId), nedForm)
                                If oFrm IsNot Nothing Then
                                    NucleusApplication.AddBNOToDiagList(oFrm, rootPanel.GetControlValue("BNO"), Nothing)
                                End If
                            End If
                        End If

                        If RefID > 0 Then
                            TerKat = "TáppénzesLap_GY"
                        Else
                            TerKat = "TáppénzesLap"
                        End If

                        ' The _JVBTN control is shown only when the patient has more than one
                        ' workplace.
                        If DataModel.Person.HasMultipleWorkplaces(PanelRecID) Then rootPanel.HideControl("_JVBTN", False)

                End Select

                ' The Kartonok row is inserted only once per content record, tagged with the
                ' logged-in user's practice. The calendar's log list is refreshed when the
                ' calendar form exists.
                If Not NucleusApp.IsKartonExists(ContentRecID) Then
                    NucleusApp.DBConn.RunSqlCmd($"INSERT INTO Kartonok (RecordID,ROOT,Type,DateOpen,ExtraID,Prx) VALUES({ContentRecID},{PanelRecID},'{TerKat}','{DateOpen.Replace("'", "''")}',{RefID},{NucleusApp.LoggedInUser.Praxis})")

                    CType(NucleusApp.AppForms.Naptar, NaptarForm)?.RefreshForgNaplo()

                    ' Case and diagnosis links are updated and the card is queued for sending only
                    ' when EESZT is enabled and SeriesCreated is set.
                    If telroZo.Nucleus.EESZT.EESZTFunctions.EESZTEnabled(False) Then
                        If SeriesCreated Then
                            NucleusApp.UpdateCoVidCase(PanelRecID, 0, ContentRecID)
                            DataModel.Diag.UpdateCaseDiagRef(PanelRecID, 0, ContentRecID)
                            EESZTQueueKatSend(ContentRecID)
                            rootPanel.HideControl("_EKAT", False)
                        End If
                    End If

                Else
                    If rootPanel.Name = "TAPPENZNAPLO" Then
                        ' For a stored sick-pay card, DateOpen is rewritten from TP_DATUM on every
                        ' save.
                        NucleusApp.DBConn.RunSqlCmd($"UPDATE Kartonok SET DateOpen='{DateOpen.Replace("'", "''")}' WHERE RecordID={ContentRecID}")
                        ' ha volt lezárás a napló elmentésekor, akkor módosítjuk a kartont!!!
                        Dim TAppenzLezar As nedFormPanel = oForm.FindPanel("TP_LEZARAS")
                        If Not TAppenzLezar Is Nothing AndAlso TAppenzLezar.Enabled Then
                            ' első körben a módosítás, vagyis a legutólsó lezárás dátumát felvivük a kartonra, ha a fejlécben nem volt kiütve semmi
                            Dim LezarDate As Date = Convert.ToDateTime(TAppenzLezar.GetControlValue("LezarDatum"))
                            ' Status|2 sets one bit and keeps the others, so a status of 1 becomes
                            ' 3.
                            NucleusApp.DBConn.RunSqlCmd($"UPDATE Kartonok SET DateClose='{LezarDate:yyyyMMdd}',Status=Status|2 WHERE RecordID={ContentRecID}")
                            ' ha a migráció miatt a kartonon a záradék módosítva lett, akkor most kell az újranyitás, mivel csak így jelenik meg a gombkiírásokban!
                            If TAppenzLezar.GetControlValue("MEGSZ_MOD")(0) = "D" Then
                                If rootPanel.GetControlValue("TP_JELL")(0) <> "5" Then
                                    If LezarDate < Today.AddDays(-30) Then LezarDate = Today
                                    ' mivel ez mindig az utolsó lezárásnál igaz, ezért nem fog puskázással járni, hogy az utolsó lezárási napra mutat ez a dátum!
                                    DataModel.Kartonok.TappenzLap.TappenzreVetel(oForm, False, LezarDate.AddDays(1).ToString("yyyy.MM.dd"))
                                End If
                            End If
                        End If
                    End If
                End If


                ' Patient-level roots reset the patient's open forms. Roots whose names end in
                ' NAPLO (every log, including sick-pay, lab and screening) and ERENDELES refresh
                ' the master card instead.
                If rootPanel.Name = "AMB_BETEG_KARTON" OrElse rootPanel.Name = "REGISZTER" Then
                    NucleusApp.FormMgr.ResetForms(PanelRecID)
                ElseIf rootPanel.Name.EndsWith("NAPLO") OrElse rootPanel.Name = "ERENDELES" Then
                    ' a törzskarton híváshoz kell, az anya kartonról töröljük ki a cache-t
                    RefreshTorzskarton(PanelRecID)
                End If

                If (oForm.Text = "Új saját beteg" Or oForm.Text = "Új ambuláns beteg") And Not Err Then

                    refpanel = oForm.FindPanel("SZEMADAT")
                    Dim EcardButton As Control = refpanel.GetControl("_ECARDBUTTON", False)

                    ' A Long in the e-card button's Tag is a record ID, which is re-linked to the
                    ' new patient's root.
                    If TypeOf (EcardButton.Tag) Is Long Then
                        DataModel.Data.Recouple(CLng(EcardButton.Tag), PanelRecID, PanelRecID)
                    End If

                    NucleusApp.FormMgr.CloseForm(oForm)
                    ' The new card is opened by its content record once the entry form is closed.
                    If PanelRecID > 0 Then OpenKarton(ContentRecID)
                End If
                ' Resets the wait cursor that was set at the start.
                Cursor.Current = Cursors.Arrow
            End If
        End If
    End Sub

    ''' <summary>
    ''' Root is the patient record. DateFrom and DateTo bound the card's DateOpen inclusively.
    ''' </summary>
    Private Sub PrintApolasiNaplo(Root As Long, DateFrom As Date, DateTo As Date)

        Dim oPerson As telroZo.Nucleus.Common.DataModel.Person = telroZo.Nucleus.Common.DataModel.Person.GetPerson(Root, True)
        ' The BETWEEN test compares yyyyMMdd strings, which sort in date order. Rows come back
        ' ordered by opening date, each with the card record's key and XML.
        Dim Tabla As DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT K.DateOpen, D.RecordKey, D.XML FROM Kartonok K INNER JOIN Data D ON K.RecordID=D.ID AND K.Root=" & Root.ToString & " AND K.Type='Nővérnapló' AND K.DateOpen BETWEEN '" & DateFrom.ToString("yyyyMMdd") & "' AND '" & DateTo.ToString("yyyyMMdd") & "' ORDER BY K.DateOpen")
        Dim Report As nedReportForm = Program.GP.NewReport(0L, "EmptyPageL", 1, False, "Ápolási napló")

        Dim apTable As RTFTable = Nothing
        Dim Tabla2 As DataTable = Nothing
        If Not Tabla Is Nothing Then
            ' The columns follow the header order set below: log number, date, activity type,
            ' activity, BNO and duration.
            Tabla2 = New DataTable
            Tabla2.Columns.Add("NAPLO", GetType(String))
            Tabla2.Columns.Add("IDO", GetType(String))
            Tabla2.Columns.Add("TEVTIP", GetType(String))
            Tabla2.Columns.Add("TEV", GetType(String))
            Tabla2.Columns.Add("BNO", GetType(String))
            Tabla2.Columns.Add("IDOTART", GetType(String))
            Dim IDO As String
            For Each dRow As DataRow In Tabla.Rows
                IDO = CStr(dRow.Item(0))
                ' An eight-character yyyyMMdd value is turned into yyyy.MM.dd for display.
                IDO = IDO.Substring(0, 4) & "." & IDO.Substring(4, 2) & "." & IDO.Substring(6, 2)
                ' The BNO column shows only the first APDIAG item, as "code - name" built from BNO
                ' and BNO_NEV.
                Tabla2.Rows.Add(dRow.Item(1), IDO, GetXMLAttribute(CStr(dRow.Item(2)), "ELL_TIP"), GetXMLAttribute(CStr(dRow.Item(2)), "ELL_OK"), GetXMLListFirstItemFormatted(CStr(dRow.Item(2)), "APDIAG", "{0} - {1}", {"BNO", "BNO_NEV"}), GetXMLAttribute(CStr(dRow.Item(2)), "IDOTART"))
            Next
            Tabla.Clear()
            Tabla.Dispose()
            ' The table is the landscape page width minus 3 wide, with the Courier New font at
            ' size 9.
            apTable = New RTFTable(Tabla2.DefaultView, "Courier New", 9, NucleusApp.DefaultValues.A4L1 - 3)
            apTable.SetColumns({"Naplószám", "Dátum", "Tevékenység típusa", "Ápolási tevékenység", "BNO", "Időtartam"})
            apTable.SetColumnsWidths({9, 10, 22, 22, 38, 8})
            apTable.RightMargin = 20
            apTable.PrintRowDividers = True

        End If
        If Not Report Is Nothing Then
            ' The first page's TEXT1 box receives the patient header and the first part of the
            ' table.
            Dim rtbText As RichTextBox = CType(Report.GetReportElement("TEXT1"), RichTextBox)
            If rtbText IsNot Nothing Then
                ' The document is landscape A4 with Hungarian locale, using the application's
                ' default RTF font and size.
                Dim rtfdoc As New RtfWriter.RtfDocument(RtfWriter.PaperSize.A4, RtfWriter.PaperOrientation.Landscape, RtfWriter.Lcid.Hungarian, NucleusApp.GUI.RTFDocDefaultFont.FontFamily.Name, CInt(NucleusApp.GUI.RTFDocDefaultFont.Size))
                Dim par As RtfWriter.RtfParagraph
                Dim fd As RtfWriter.FontDescriptor

                par = rtfdoc.addParagraph()
                fd = rtfdoc.createFont(NucleusApp.GUI.RTFDocDefaultFont.FontFamily.Name)
                par.AddText("A beteg neve: ", fd, NucleusApp.GUI.RTFDocDefaultFont.Size)
                par.AddText(oPerson.Nev, fd, NucleusApp.GUI.RTFDocDefaultFont.Size, RtfWriter.FontStyleFlag.Bold)
                par.AddText("    születési ideje: ", fd, NucleusApp.GUI.RTFDocDefaultFont.Size)
                par.AddText(oPerson.SzulIdo, fd, NucleusApp.GUI.RTFDocDefaultFont.Size, RtfWriter.FontStyleFlag.Bold)
                par.AddText("    TAJ száma: ", fd, NucleusApp.GUI.RTFDocDefaultFont.Size)
                par.AddText(oPerson.TAJ & vbNewLine, fd, NucleusApp.GUI.RTFDocDefaultFont.Size, RtfWriter.FontStyleFlag.Bold)
                par.AddText($"Időszak: {DateFrom:yyyy.MM.dd} - {DateTo:yyyy.MM.dd}", fd, NucleusApp.GUI.RTFDocDefaultFont.Size)

                par = rtfdoc.addParagraph()
                If Not apTable Is Nothing Then
                    ' The first table chunk is added to the header document before rendering. Each
                    ' further chunk goes onto a new empty page until the table reports it is
                    ' complete.
                    apTable.GenerateNextPage(rtfdoc)
                    rtbText.Rtf = rtfdoc.render()
                    While Not apTable.IsCompleted
                        rtbText = CType(Report.AddNewEmptyPage(), RichTextBox)
                        rtbText.Rtf = apTable.GenerateNextPage(Nothing, NucleusApp.DefaultValues.A4L)
                    End While
                    Tabla2.Clear()
                    Tabla2.Dispose()
                Else
                    ' Without a table, only the patient header and the period line are rendered.
                    rtbText.Rtf = rtfdoc.render()
                End If

            End If
        End If
    End Sub
End Class
