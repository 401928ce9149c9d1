' Routes UI events from the form system to the GP module's actions through the single
' CallBackHandler dispatcher. It picks a branch by event type, then usually by the sender
' control's Name, its document or root panel name, or the short code in e.Refer. Each branch
' forwards to shared helpers: NucleusApp, Gyogyszereles, DataModel, StructuredDocs, EESZTFunctions
' and the EESZT queue methods of the class. The shared EESZT object, the database connection and
' the global options are read by many branches. Each branch casts the sender to the type it
' expects, so the caller must pass a matching sender for each event type or the cast throws.
Imports System.IO
Imports System.Reflection
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Rendering
Imports DevComponents.DotNetBar.Metro
Imports DevComponents.Editors.DateTimeAdv
Imports DevComponents.AdvTree
Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.nedRecept
Imports System.Drawing.Printing
Imports telroZo.Nucleus.EESZT
Imports DevComponents.WinForms.Drawing
Imports DevComponents.WinForms

Partial Public Class NucleusGP

#Region "Callbak, EventHandling"
    ''' <summary>
    ''' Single entry point for table, form, document, journal and button events of the module. There
    ''' is no Case Else, so unlisted event types and unlisted control names or codes do nothing.
    ''' Many branches use sender casts and e.Content casts without type checks, so the sender and
    ''' payload must match what the branch expects.
    ''' </summary>
    Friend Sub CallBackHandler(sender As Object, e As nedEventArgs)

        Select Case e.EventType
            ' These event types are accepted but run no code here.
            Case EventTypes.Close,
            EventTypes.NewForm,
            EventTypes.RefreshRequest,
            EventTypes.DocOpen,
            EventTypes.DataChanged,
            EventTypes.ListClose
            Case EventTypes.SubItemClick
                ' The table name picks the list processor: six diagnosis-style tables share
                ' ProcessListViewBNO, and any table not named here ignores the click.
                Select Case CType(sender, nedTableView).Name
                    Case "DIAGNOZIS", "_KRONBET", "_KORBET", "SZURES", "SZURDIAG", "Gondozások"
                        NucleusApp.ProcessListViewBNO(CType(sender, nedTableView).TableControl, e)
                    Case "OENOList"
                        NucleusApp.ProcessListViewOENO(CType(sender, nedTableView).TableControl, e)
                    Case "ALKKORL", "KORFELT"
                        NucleusApp.ProcessJogsKorl(CType(sender, nedTableView).TableControl, e)
                End Select
            Case EventTypes.SubItemLeftClick
                ' Only clicks in the "Felírás" column count; the left click passes False and the
                ' right click passes True to the same ProcessGyogyszClick, which is also reached
                ' from a double-click further down.
                If e.Refer = "Felírás" Then
                    Gyogyszereles.ProcessGyogyszClick(CType(sender, nedTableView), False, CType(e.Content, GyogyszerRec))
                End If

            Case EventTypes.SubItemRightClick
                If e.Refer = "Felírás" Then
                    Gyogyszereles.ProcessGyogyszClick(CType(sender, nedTableView), True, CType(e.Content, GyogyszerRec))
                End If

            Case EventTypes.GridDoubleClick
                Dim ctl As nedTableView = CType(sender, nedTableView)
                Select Case ctl.Name
                    Case "_GYOGYSZ_ALLERGIAK"
                        ' The letter passed to EditAllerg separates the two allergy tables: "G"
                        ' for the drug allergy table and "A" for the other one, matching UjAllerg
                        ' in the BeforeRowDelete branch.
                        EditAllerg(ctl, "G")
                    Case "_ALT_ALLERGIAK"
                        EditAllerg(ctl, "A")
                    Case "_ALL_GYOGYSZEREK", "_AKT_GYOGYSZ"
                        Dim rc As GyogyszerRec = CType(e.Content, GyogyszerRec)
                        Dim tp As String
                        ' The Allando flag becomes the type code for OpenRecept: "A" when set, "T"
                        ' otherwise.
                        If rc.Allando Then
                            tp = "A"
                        Else
                            tp = "T"
                        End If

                        ' The clicked column decides the action: "Felírás" behaves like a left
                        ' click, the "EESZT" column does nothing, and any other column opens the
                        ' prescription with the row's ID and type code.
                        If ctl.TableControl.GetClickedColumnnName = "Felírás" Then
                            Gyogyszereles.ProcessGyogyszClick(CType(sender, nedTableView), False, CType(e.Content, GyogyszerRec))
                        ElseIf ctl.TableControl.GetClickedColumnnName = "EESZT" Then
                            Exit Sub
                        Else
                            OpenRecept(CType(ctl.Parent, nedFormPanel), rc.ID, tp, False)
                        End If
                    Case "_MEGJELENESEK"
                        ' Rows with zero or negative IDs are ignored, so only positive record IDs
                        ' reach OpenKarton.
                        If ctl.SelectedID > 0 Then
                            OpenKarton(ctl.SelectedID)
                        End If
                    Case "_TOVABBKULDESEK"
                        ' The sign of SelectedID marks the row kind. A negative ID, e.g. -42,
                        ' opens OMSZBeu with 42 and the form's VizsgalatiLap. Zero or positive IDs
                        ' go to OpenReport with -1 and the AutoSave option. RowDeleteConfirmed
                        ' below uses the same sign rule.
                        If ctl.SelectedID < 0 Then
                            NucleusApp.OpenOMSZBeu(-1 * ctl.SelectedID, CType(CType(ctl.FindForm, nedForm).Content, Kartonok.VizsgalatiLap))
                        Else
                            NucleusApp.OpenReport(ctl.SelectedID, -1, NucleusApp.GlobalOptions.AutoSave)
                        End If
                    ' A double-click on this table has no action.
                    Case "_OLTASOK"
                    Case "GYSELIST"
                        ' While a nedTextInput inside the view is the active control, the
                        ' double-click is left to that input and no popup is built.
                        If TypeOf ctl.ActiveControl Is nedTextInput Then Exit Sub

                        Dim pct As New GyogyszDetailCtl
                        ' The value comes from the second column of the first selected row; with
                        ' no selection it is empty and no popup is shown.
                        Dim mak As String = If(ctl.TableControl.SelectedItems.Count > 0, ctl.TableControl.SelectedItems(0).SubItems(1).Text, "")
                        If mak.Length > 0 Then
                            pct.UpdateContent(mak)
                            NucleusApplication.ShowPopup(pct, ctl)
                        End If
                End Select

            Case EventTypes.RefreshData
                Dim ctl As nedTableView = CType(sender, nedTableView)
                Select Case ctl.Name
                    ' Only the "OLTASOK" table reacts to a refresh, by queueing its data for
                    ' EESZT.
                    Case "OLTASOK"
                        EESZTQueueProAddOlt(ctl)
                End Select
            Case EventTypes.RequestData
                Dim pct As nedTableView = CType(sender, nedTableView)
                ' Codes starting with "P" fill the POCT rows and return before the numeric codes
                ' are checked. Each new row has six columns with only the first filled. Column 0
                ' is checked first, so a name already listed is never added twice.
                If e.Refer.StartsWith("P") Then
                    Dim ptbl As nedListView = pct.TableControl
                    If e.Refer = "PV" Then
                        ' "PV" adds every POCT list entry whose key starts with "V", skipping
                        ' names the table already holds.
                        For Each itm In DataModel.Lists.POCT
                            If itm.Key.StartsWith("V") AndAlso Not ptbl.ContainsData(0, itm.Value) Then
                                ptbl.Items.Add(New ListViewItem(New String() {itm.Value, "", "", "", "", ""}))
                            End If
                        Next
                    Else
                        Dim nm As String = DataModel.Lists.GetPOCTText(e.Refer)
                        ' Any other "P" code adds the single name GetPOCTText returns; an empty
                        ' name adds nothing.
                        If nm.Length > 0 AndAlso Not ptbl.ContainsData(0, nm) Then
                            ptbl.Items.Add(New ListViewItem(New String() {nm, "", "", "", "", ""}))
                        End If
                    End If
                    Exit Sub
                End If
                ' The numeric codes are the same two-digit prefixes that start the menu entries
                ' built in the FormCustomControl branch, e.g. "02Gyógyszer kiváltások ellenőrzése"
                ' and "02".
                Select Case e.Refer
                    Case "01"
                        Riports.ReceptHist(CType(pct.Parent, nedFormPanel))
                    Case "02"
                        ' eEszt Gyógyszer kiváltások ellenőrzése
                        EESZTStartCheckGyKiv(pct, CType(pct.FindForm, nedForm).Content.PID)
                    Case "03", "07"
                        ' "03" and "07" share the TAJ lookup and differ only in the first
                        ' OpenEHRDlr argument: 2 for "03" and 0 for "07". The _DOKUMENTUMOK branch
                        ' below uses 1. After the dialog call, the form's person is set as the
                        ' EESZT search identity.
                        Dim tj As String = DataModel.Base.Karton.GetTAJ(CType(pct, Object))
                        If e.Refer = "03" Then
                            OpenEHRDlr(2, tj)
                        Else
                            OpenEHRDlr(0, tj)
                        End If
                        EESZTFunctions.SetAzonForEESZTSearch(DataModel.Person.GetPerson(NucleusApp.DBConn.DBClient, CType(pct.FindForm, nedForm).Content.PID))
                    Case "04"
                        'Queue-ba rletkezik eProfil beküldese
                        EESZTQueueProAddRec(pct)
                    Case "05"
                        ' Queue-ba rletkezik eKatalógus bejegyzés (újra)küldése
                        EESZTQueueKatReSend(pct)
                    Case "06"
                        ' eEszt eKatalógus bejegyzés törlése
                        If EESZTFunctions.EESZTEnabled(False) AndAlso pct.SelectedID > 0 AndAlso
                            NucleusApplication.ShowYesNoQuestion("eKatalógus törlése", "Biztos, hogy törli a katalógusbejegyzést az EESZT-ből?", Nothing) Then
                            EESZTStartKatDelete(pct)
                        End If
                    Case "08"
                        ' Gy lista frissítése
                        UpdateGyogyszerLists(CType(pct.Parent, nedFormPanel))
                    Case "09"
                        ' eEszt eBeutaló törlése
                        If EESZTFunctions.EESZTEnabled(False) AndAlso pct.SelectedID <> 0 Then
                            If NucleusApplication.ShowYesNoQuestion("eBeutaló törlése", "Biztos, hogy törli az eBeutalót az EESZT-ből?", Nothing) Then
                                EESZTFunctions.StartBeuDelete(EESZT, pct)
                            End If
                        End If
                    Case "10"
                        ' Időpontok keresése
                        If NucleusApplication.NucleusApp.ProgramOptions.Contains("I") Then
                            Dim pid As Long = CType(pct.FindForm, nedForm).Content.PID
                            ' The Using block disposes the dialog once its modal loop returns.
                            Using ecd As New EPUv2IdoSearch(EESZT, pid, pct.SelectedID)
                                ecd.ShowDialog()
                            End Using
                        Else
                            NucleusApplication.ShowInfo("Időpontok keresése", "Ez a funkció jelenleg nem elérhető.", Nothing)
                        End If
                    Case "11"
                        EESZTQueueBEUReSend(pct)
                    Case "12"
                        ' eEszt kézipatikai kiadás (saját)
                        If NucleusApp.Kezipatika.Length > 0 Then
                            If EESZTFunctions.EESZTEnabled(True) AndAlso IsEESZTOK(True) Then
                                Using ekez As New Kezipatika(CType(pct.FindForm, nedForm).RecID)
                                    ' The handler is attached just for the life of the modal
                                    ' dialog and detached before the Using block disposes it.
                                    AddHandler ekez.RcptSetKeziKiad, AddressOf EEESZTKeziKiad
                                    ekez.ShowDialog()
                                    RemoveHandler ekez.RcptSetKeziKiad, AddressOf EEESZTKeziKiad
                                End Using
                            End If
                        Else
                            NucleusApplication.ShowInfo("Kézipatika", "Az Ön rendszerében nincs beállítva kézipatika.", Nothing)
                        End If
                    Case "13"
                        ' Beutaló nyomtatása
                        If CType(CType(pct.FindForm, nedForm).Content, Kartonok.VizsgalatiLap).ID > 0 Then
                            NucleusApp.OpenOMSZBeu(0, CType(CType(pct.FindForm, nedForm).Content, Kartonok.VizsgalatiLap))
                        End If
                    Case "14"
                        ' eEszt Beutaló újbóli beküldése 
                        If EESZTFunctions.EESZTEnabled(False) AndAlso pct.SelectedID <> 0 Then
                            ' The EESZT ID is looked up under the "BS" key, the same key the
                            ' deletion guard in RowDeleteConfirmed checks with EESZTTaskExits.
                            GeteBeut(pct, pct.SelectedID, EESZTService.EESZTGetEID("BS", pct.SelectedID))
                        End If
                    Case "15"
                        ' eEszt Beutalók lekérdezése
                        OpenEBeutSearch(1, DataModel.Base.Karton.GetTAJ(CType(pct, Object)))
                End Select
            Case EventTypes.BeforeRowDelete
                ' For these tables the event opens a history popup, a list or a new-entry dialog,
                ' and nothing is deleted here.
                Dim pctb As nedTableView = CType(sender, nedTableView)
                Dim pnlb As nedFormPanel = CType(pctb.Parent, nedFormPanel)
                Select Case pctb.Name
                    Case "DIAGNOZIS"
                        Kartonok.VizsgalatiLap.ShowHistoryPopup(CType(pctb.FindForm, nedForm).ExtraID, pnlb, pctb.ToolsAncor)
                    Case "_ALL_GYOGYSZEREK"
                        Gyogyszereles.KorabbiGyogyszerek(pnlb)
                    Case "_ALT_ALLERGIAK"
                        UjAllerg(pctb, "A")
                    Case "_GYOGYSZ_ALLERGIAK"
                        UjAllerg(pctb, "G")
                    Case "_DOKUMENTUMOK"
                        ' The person comes from the panel's RecordRoot; its TAJ opens the document
                        ' dialog in mode 1, and the same person is set for the EESZT search.
                        Dim pr As DataModel.Person = DataModel.Person.GetPerson(NucleusApp.DBConn.DBClient, pnlb.RecordRoot)
                        OpenEHRDlr(1, pr.TAJ)
                        EESZTFunctions.SetAzonForEESZTSearch(pr)
                    Case "SZURES", "OLTASOK"
                        Dim list As nedListView = pctb.TableControl
                        Dim frm As nedForm = CType(pctb.FindForm, nedForm)
                        Dim meg As DataModel.Person = CType(frm.Content, DataModel.Kartonok.VizsgalatiLap).PersonalData
                        ' Age picks the list source. For SZURES with a child under 1 year, the
                        ' list is replaced by the fixed screening rows 010 to 070. For OLTASOK
                        ' under 14 years, Oltasok fills the list. Everything else, e.g. SZURES for
                        ' a 10-year-old, goes to F2Lists.
                        If pctb.Name = "SZURES" AndAlso meg.Eletkor(DateIntervals.Year) < 1 Then
                            ' Clearing first keeps repeated events from stacking duplicate rows.
                            list.Items.Clear()
                            list.Items.Add(New ListViewItem(New String() {"010", "Testi fejlettség vizsgálata", ""}))
                            list.Items.Add(New ListViewItem(New String() {"020", "Teljes fizikális vizsgálat - fejlődési rendellenesség szűrése", ""}))
                            list.Items.Add(New ListViewItem(New String() {"030", "Idegrendszer vizsgálata", ""}))
                            list.Items.Add(New ListViewItem(New String() {"040", "Pszichomotoros és mentális fejlődés vizsgálata", ""}))
                            list.Items.Add(New ListViewItem(New String() {"050", "Érzékszervek működésének vizsgálata", ""}))
                            list.Items.Add(New ListViewItem(New String() {"060", "Mozgásszervi vizsgálat", ""}))
                            list.Items.Add(New ListViewItem(New String() {"061", "Csípőficam szűrése", ""}))
                            ' Row "070" is added only when the person's Nem field is "1".
                            If meg.Nem = "1" Then list.Items.Add(New ListViewItem(New String() {"070", "Rejtettheréjűség vizsgálata", ""}))
                        ElseIf pctb.Name = "OLTASOK" AndAlso meg.Eletkor(DateIntervals.Year) < 14 Then
                            Oltasok(CType(frm.Content, Kartonok.VizsgalatiLap))
                        Else
                            F2Lists(pnlb, frm, New oEventArgs("", list, pctb.Name))
                        End If
                End Select
            Case EventTypes.RowDeleteConfirmed
                Dim pctr As nedTableView = CType(sender, nedTableView)
                Select Case pctr.Name
                    ' Each branch sets e.Cancel and then carries out the removal itself through
                    ' the application's own delete routines.
                    Case "_DOKUMENTUMOK" ' Törli az eHR dokumentumot is
                        e.Cancel = True
                        NucleusApp.DokDelete(pctr, pctr.SelectedID)
                    Case "_MEGJELENESEK"
                        e.Cancel = True
                        ' RemoveRAT runs only when DeleteKarton reports success, and it receives
                        ' the negated selected ID.
                        If NucleusApp.DeleteKarton(pctr) Then
                            StructuredDocs.RemoveRAT(NucleusApp, pctr, EESZT, -1 * pctr.SelectedID)
                        End If
                    Case "_TOVABBKULDESEK" ' Törli a továbbküldést, mind a sima, és a strukturált
                        e.Cancel = True
                        Dim res As Integer
                        Dim frm As nedForm = CType(pctr.FindForm, nedForm)
                        ' Status is a bit field: bit 2 marks a referral that has already been
                        ' reported. For example, Status 3 gives 3 And 2 = 2 and blocks deletion,
                        ' while Status 1 gives 0 and lets it continue.
                        res = CInt(NucleusApp.DBConn.RunScalarQry(String.Format("SELECT Status FROM Kartonok WHERE RecordID={0}", frm.RecID)))
                        If (res And 2) = 2 Then
                            NucleusApplication.ShowError("Beutaló törlése", "A beutaló már lejelentésre került, így nem törölhető!", frm)
                            Exit Sub
                        End If
                        Dim resid As Long = pctr.SelectedID
                        ' A pending "BS" task for this ID blocks deletion while EESZT is enabled.
                        If EESZTFunctions.EESZTEnabled(True) AndAlso EESZTTaskExits("BS", resid) Then
                            ' Egyelőre fenntartom, hogy nem törölhető itt ha küldés alatt van...
                            NucleusApplication.ShowError("eBeutaló törlése", "Az eBeutaló csak az EESZT-ből való visszahívást követően törölhető!", frm)
                            Exit Sub
                        End If
                        If NucleusApplication.ShowYesNoQuestion("Beutaló törlése", "Biztos, hogy törölni akarja a beutalót?", frm) Then
                            ' A negative ID is a structured referral and is deleted by its
                            ' absolute value; others delete the document and its data. Either way
                            ' the row is then removed from the view by its original ID.
                            If resid < 0 Then
                                NucleusApp.DeleteStructuredBeu(-1 * resid)
                            Else
                                NucleusApp.DeleteDocAndData(resid)
                            End If
                            pctr.DeleteTableRow(resid)
                        End If

                    Case "ALKKORL", "KORFELT"
                        ' The sender's form must be an RTFDocument. After the row is removed, an
                        ' empty row is appended. The document field named after the table is then
                        ' rebuilt from the remaining rows, using the "{0} {1} - {2}" pattern and
                        ' the "; " separator.
                        Dim pnl As RTFDocument = CType(pctr.FindForm(), RTFDocument)
                        e.Cancel = True
                        pctr.TableControl.Items.Remove(CType(e.Content, ListViewItem))
                        pctr.TableControl.AddEmptyRow()
                        pnl.SetTextField(pctr.Name, pctr.GetContentFormatted("{0} {1} - {2}", "; "))
                End Select
            Case EventTypes.MenuRequest
                Dim pnm As RTFDocument = CType(sender, RTFDocument)
                Dim chd As List(Of String) = Nothing
                Dim sog As String = Nothing

                ' Only the two referral documents and the five-year statistics document build
                ' context menus; any other document leaves the list Nothing and shows no popup.
                If pnm.DocName = "rtf_FOGYBEUT" OrElse pnm.DocName = "rtf_FOBBEUT" Then
                    chd = NucleusApp.ContextMenus(e.Refer, pnm.RootID, sog)
                ElseIf pnm.DocName = "rtf_5EvesStat" AndAlso e.Refer.StartsWith("STATUS") Then
                    sog = e.Refer
                    ' The Refer text itself is the LISTS name, with single quotes doubled inside
                    ' the SQL literal.
                    chd = NucleusApp.DBConn.RunSqlToList(String.Format("SELECT Value FROM LISTS WHERE Name='{0}' ORDER BY Value", sog.Replace("'", "''")))
                End If
                If chd IsNot Nothing AndAlso chd.Count > 0 Then
                    ' The popup is a third of the document's width, e.g. 900 pixels gives 300. Its
                    ' field name is sog when set, otherwise the document's selected field name.
                    pnm.ShowPopup(New Custom_Controls.SimpleList(CInt(pnm.Width / 3), pnm, If(sog, pnm.SelectedFieldName), chd), True)
                End If

            Case EventTypes.RowJustAdded
            Case EventTypes.FocusChanged
            Case EventTypes.MainMenuCreate
            Case EventTypes.MainMenuDestroy

            Case EventTypes.DocSave
                ' The form is saved first; the EESZT catalogue resend is queued only when a PK
                ' identifier is configured and CollectPKTev returns True.
                SaveForm(CType(sender, nedForm), Nothing, Nothing, False)
                If NucleusApp.SzolgaltatoAdatok.PKAzon.Length > 0 Then
                    If NucleusApp.CollectPKTev(sender) Then
                        '' Kuldes...
                        EESZTQueueKatReSend(CType(sender, nedForm).RecID)
                    End If
                End If

            Case EventTypes.DocClose
                Dim cfm As nedForm = CType(sender, nedForm)
                Dim vl As Kartonok.VizsgalatiLap = NucleusApplication.GetVizsgalatiLap(cfm)
                If vl IsNot Nothing Then vl.HideAnamnPanel()
                ' The CheckForGyrend call runs only for a form with a non-negative RecID whose
                ' root panel is "BETEGFORGNAPLO" and whose close code is "2".
                If cfm.RecID >= 0 AndAlso cfm.RootPanel = "BETEGFORGNAPLO" AndAlso e.Refer = "2" Then CheckForGyrend(cfm)

            Case EventTypes.SelectionEnd
                Dim vl As Kartonok.VizsgalatiLap = NucleusApplication.GetVizsgalatiLap(sender)
                If vl IsNot Nothing Then
                    ' The sheet is marked closed before its catalogue end-send is queued, and only
                    ' when it reports a pending resend.
                    If vl.NeedsToResendEKat Then
                        vl.SetClosed()
                        EESZTQueueKatEndSend(vl.ID)
                    End If
                End If
            Case EventTypes.DoubleClick
                ' Three unrelated double-click sources are told apart by sender type and the Refer
                ' code; other combinations do nothing.
                If TypeOf sender Is PanelHost AndAlso e.Refer = "makro" Then
                    Dim lst As List(Of String) = CreateMakroList("1")
                    If lst IsNot Nothing AndAlso lst.Count > 0 Then
                        NucleusApplication.ShowPopup(nedPopup.ListMode.MultiList, lst, CType(sender, Control), nedPopup.SelectionAction.OpenForm,
                                                     AddressOf MacroFunctions.ProcessMakro)
                        lst.Clear()
                    End If
                ElseIf TypeOf sender Is StructuredBEU AndAlso e.Refer = "send" Then
                    ' The queue receives the negated record ID with a CoVid OMSZ referral built
                    ' for that ID. EESZT?.UnitID yields Nothing when no EESZT object exists.
                    EESZTQueueBeutSend(-1 * e.Id, StructuredDocs.CreateCoVidOMSZBeu(NucleusApp, e.Id, EESZT?.UnitID), False)
                ElseIf e.Refer = "oTP" Then
                    OpenTPNaplo(0)
                End If

            Case EventTypes.ChangeStatus
                ' Only NAVCommEventArgs senders update the NAV status. Result "200" shows green,
                ' and any other result shows red with the sender's message. The members are
                ' reached through late binding on Object.
                If TypeOf sender Is NAVCommEventArgs Then
                    If sender.Result = "200" Then
                        MainMenu.SetStatus("NAV", Color.LimeGreen, "kapcsolat rendben")
                    Else
                        MainMenu.SetStatus("NAV", Color.Red, sender.Message)
                    End If
                End If

            Case EventTypes.PrintRequest
                Dim pnm As nedForm = CType(sender, nedForm)
                ' The root panel name picks the print routine; "LABORNAPLO" prints nothing.
                Select Case pnm.RootPanel
                    Case "AMB_BETEG_KARTON"
                        PrintTorzsKart(pnm, True)
                    Case "BETEGFORGNAPLO"
                        ' The ambulatory sheet template is read from an embedded resource of the
                        ' executing assembly; the resource name must match exactly, because a
                        ' missing resource gives a null stream and the StreamReader constructor
                        ' throws.
                        NucleusApp.PrintAmbLapGP(pnm, New StreamReader(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Nucleus.VLAP1.rtf")),
                                                 NucleusApp.SzolgaltatoAdatok, OrvosAdatok, AddressOf CallBack)
                    Case "ERENDELES"
                        PrintErendeles(pnm)
                    Case "LABORNAPLO"
                    Case "NOVERNAPLO"
                        PrintNoverNaplo(pnm)
                    Case "REGISZTER"
                        PrintTorzsKart(pnm, False)
                    Case "SZURNAPLO"
                        NucleusApp.PrintPKSzures(pnm, New StreamReader(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Nucleus.PKSZ.rtf")), AddressOf CallBack)
                    Case "TAPPENZNAPLO"
                        PrintTPNaplo(pnm)
                End Select

            Case EventTypes.TreeItemDoubleClick
                ' A ListViewItem sender opens the card whose root ID is stored in its Tag.
                ' Otherwise OpenKarton is always tried first. Only when it returns False and Refer
                ' is "T" is the ID opened as a card root instead.
                If TypeOf sender Is ListViewItem AndAlso CType(sender, ListViewItem).Tag IsNot Nothing Then
                    OpenTorzsKartonByRoot(CType(CType(sender, ListViewItem).Tag, Long))
                ElseIf (Not OpenKarton(e.Id)) AndAlso e.Refer = "T" Then
                    OpenTorzsKartonByRoot(e.Id)
                End If
            Case EventTypes.TreeItemClick
                If e.Refer = "VL" Then UjVizsgalatiLap(e.Id)
            Case EventTypes.ListViewEnter
                Dim lV As ListView = CType(e.Content, ListView)
                ' The two list checks are independent. DokList opens the document whose ID is in
                ' the first column.
                If lV.Name = "DokList" AndAlso lV.SelectedItems.Count > 0 Then
                    OpenDocument(lV, CLng(lV.SelectedItems(0).SubItems(0).Text), 0)
                End If
                If lV.Name = "ResultList" AndAlso lV.SelectedItems.Count > 0 Then
                    ' In ResultList, the fourth column tells the kinds apart: text ending in
                    ' "karton" opens by root, anything else opens the visit; both use the ID in
                    ' the first column.
                    If lV.SelectedItems(0).SubItems(3).Text.EndsWith("karton") Then
                        OpenTorzsKartonByRoot(CLng(lV.SelectedItems(0).SubItems(0).Text))
                    Else
                        OpenKarton(CLng(lV.SelectedItems(0).SubItems(0).Text))
                    End If
                End If

            Case EventTypes.FormCustomControl
                Dim form As nedFormPanel = CType(sender, nedFormPanel)
                Select Case form.Name
                    Case "ORVOSIVELEMENY"
                        With CType(form.GetControl("DIAGNOZIS", False), nedTableView)
                            Call .ShowToolBar("Régebbi vizsgálati lapok", Nothing, False, Nothing, Nothing, Nothing)
                        End With
                    Case "GOMBOK"
                        ' Megvizsgáljuk hogy jogosult-e felírásra
                        Dim eletkor As Integer = DataModel.Person.CalcEletkor(DataModel.Person.GetDOB(CType(form.FindForm, nedForm).ExtraID), DateIntervals.Year)
                        If eletkor < 18 Then
                            Dim ctl As Control = form.GetControl("_TAPPENZ", True)
                            If ctl IsNot Nothing Then
                                If eletkor < 12 Then
                                    ctl.Text = "Gondviselő táppénzre vétele"
                                Else
                                    form.AddButtonSubItems("_TAPPENZ", "GTP", "Gondviselő táppénzre vétele")
                                End If

                            End If
                        End If

                        ' The template codes become sub-items of the referral button; the chosen
                        ' code returns as e.Content in the "BEU" branch of ButtonClicked.
                        Dim lst As List(Of String) = NucleusApp.DBConn.RunSqlToList("SELECT Code FROM lists WHERE Name='RTFSablonokB' ORDER BY Code")
                        form.AddButtonSubItems("_BEUTBTN", "BEU", lst.ToArray)

                    Case "DOKUMENTUMOK"
                        form.ReadOnly = False
                        Dim lst As List(Of String) = NucleusApp.DBConn.RunSqlToList("SELECT Code FROM Lists WHERE Name='Dok.típusok' ORDER BY CODE")
                        ' Both extra entries are inserted at index 0. On a "Vizsgálati lap" form,
                        ' the sheet-only entry therefore ends up first and "Minden dokumentum"
                        ' second, ahead of the database types.
                        lst.Insert(0, "Minden dokumentum")
                        If form.FindForm.Text = "Vizsgálati lap" Then lst.Insert(0, "A vizsgálati lap dokumentumai")
                        With CType(form.GetControl("_DOKUMENTUMOK", False), nedTableView)
                            .ShowToolBar("eHr dokumentumok", "Dok. típus:", True, "Dok.lista frissítése",
                                          lst.ToArray, Nothing)
                        End With
                    Case "GYOGYSZERELES"
                        With CType(form.GetControl("_ALL_GYOGYSZEREK", False), nedTableView)
                            Call .ShowToolBar("Korábban szedett gyógyszerek", Nothing, False, "EESZT",
                                               Nothing, New String() {"01Gyógyszer felírás történet",
                                                                      "02Gyógyszer kiváltások ellenőrzése",
                                                                      "03Gyógyszerfelírások lekérdezése (saját és egyéb szolgáltatók receptjei)",
                                                                      "-", "12Kézipatikai kiadás", "-", "08Státuszok frissítése"})
                        End With
                    Case "ALL.GYOGYSZEREK"
                        With CType(form.GetControl("_ALL_GYOGYSZEREK", False), nedTableView)
                            Call .ShowToolBar("", Nothing, False, "EESZT",
                                              Nothing, New String() {"04eProfil frissítés",
                                                                      "02Gyógyszer kiváltások ellenőrzése",
                                                                      "03Gyógyszerfelírások lekérdezése (saját és egyéb szolgáltatók receptjei)"})
                        End With
                    Case "TOVABBKULDESEK"
                        With CType(form.GetControl("_TOVABBKULDESEK", False), nedTableView)
                            Call .ShowToolBar("", Nothing, False, "EESZT",
                                              Nothing, New String() {"11eBeutaló (újra)küldése",
                                                                     "09eBeutaló törlése",
                                                                     "14eBeutaló státusz ellenőrzése",
                                                                     "15eBeutalók lekérdezése", "-", "10Időpontok keresése"})
                        End With
                    Case "MEGJELENESEK"
                        With CType(form.GetControl("_MEGJELENESEK", False), nedTableView)
                            Call .ShowToolBar("Összes bejegyzés", Nothing, False, "EESZT",
                                              Nothing, New String() {"05eKatalógus bejegyzés (újra)küldése",
                                                                     "06eKatalógus bejegyzés törlése",
                                                                     "-",
                                                                     "07eKatalógus lekérdezése"})
                        End With
                    Case "OLTASOK"
                        With CType(form.GetControl("OLTASOK", False), nedTableView)
                            Call .ShowToolBar("Időszakos oltások", Nothing, False, "EESZT beküldés",
                                               Nothing, Nothing)
                        End With
                    Case "SZURES_LISTA"
                        With CType(form.GetControl("SZURES", False), nedTableView)
                            Call .ShowToolBar("Időszakos szűrések", Nothing, False, Nothing,
                                               Nothing, Nothing)
                        End With
                    Case "ALLERGIAK"
                        With CType(form.GetControl("_GYOGYSZ_ALLERGIAK", False), nedTableView)
                            Call .ShowToolBar("Új", Nothing, False, Nothing,
                                               Nothing, Nothing)
                        End With
                        With CType(form.GetControl("_ALT_ALLERGIAK", False), nedTableView)
                            Call .ShowToolBar("Új", Nothing, False, Nothing,
                                               Nothing, Nothing)
                        End With
                    Case "LABORVIZSG"
                        With CType(form.GetControl("Vizsgálatok", False), nedTableView)
                            Call .ShowToolBar("", Nothing, False, "+ POCT vizsgálat",
                                              Nothing, DataModel.Lists.GetPOCTVizsgalatok)
                        End With
                    Case "STATUSTILES"
                        '' Státusz Tile-ok feltöltése
                        DataModel.Kartonok.Torzskarton.SetGyStatusok(form, form.GetControl("STATUSTILES", False), CType(form.FindForm, nedForm).ExtraID)
                End Select

            Case EventTypes.ButtonClicked
                Dim pnl As nedForm = CType(CType(sender, Control).FindForm, nedForm)
                Select Case e.Refer
                    Case "GTP"
                        ' Szülő lefoglalása, táppénzre vétele
                        Dim tpr As Long = CLng(NucleusApp.DBConn.RunScalarQry(String.Format("SELECT ExtraID FROM Kartonok WHERE Type like 'TáppénzesLap%' AND DateClose is null AND (ROOT={0} OR ExtraID={1})", pnl.ExtraID, pnl.ExtraID)))
                        If tpr <= 0 Then
                            If Not NucleusApplication.ShowYesNoQuestion("Táppénzre vétel", "12 éven felüli gyermek gondviselőjét csak méltányosságból, külön engedéllyel lehet táppénzre venni!<br/><br/>Folytatja?", pnl) Then
                                Exit Sub
                            End If

                        End If
                        ' A new card is opened only when TappenzreVetel returns a positive ID.
                        Dim newTPID As Long = Kartonok.TappenzLap.TappenzreVetel(pnl, True, Nothing)
                        If newTPID > 0 Then
                            OpenKarton(newTPID)
                        End If
                    Case "BEU"
                        ' Beutaló
                        Dim rd As RTFDocument
                        ' The BeutA5 global option picks the A5 referral template over the
                        ' standard one.
                        If NucleusApp.GlobalOptions.BeutA5 Then
                            rd = NewRtfDoc(pnl, "rtf_BeutA5", 1, True, Nothing)
                        Else
                            rd = NewRtfDoc(pnl, "rtf_Beut", 1, True, Nothing)
                        End If

                        If rd IsNot Nothing Then
                            ' A document that failed to load is disposed at once; a loaded one
                            ' receives the chosen template and is passed to RtfSablonCallBack.
                            If rd.Loaded Then
                                ' The template goes into the referral's body, the empty line above its date, as picked there from "Sablonok".
                                rd.SelectLineAbove("KELTEZES")
                                ' e.Content carries the template code chosen from the sub-items;
                                ' its text is read from the same RTFSablonokB list, with quotes
                                ' doubled for the SQL literal.
                                rd.LoadSablon(CStr(e.Content), CStr(NucleusApp.DBConn.RunScalarQry(String.Format("SELECT Value FROM Lists WHERE Name='RTFSablonokB' AND Code='{0}'", CStr(e.Content).Replace("'", "''")))))
                                RtfSablonCallBack(rd, e)
                            Else
                                rd.Dispose()
                            End If
                        End If
                    Case "ADDEP"
                        ' The eProfil dialog opens only after a silent EESZT login check; it gets
                        ' the form's ExtraID and a new EESZTID built from Nothing and 0.
                        If IsEESZTOKSilent(True) Then
                            Using epO As New eProRecord(EESZT, pnl.ExtraID, New EESZTID(Nothing, 0))
                                epO.ShowDialog()
                            End Using
                        Else
                            NucleusApplication.ShowWarrning("eProfil", "Az eProfil bejegyzések rögzítéséhez be kell jelentkezni az EESZT rendszerbe.", pnl)
                        End If
                End Select

            Case EventTypes.ReleaseRowHighLight
                Dim tbl As nedTableView = CType(sender, nedTableView)
                ' The Refer text is passed on as the file to archive for the table's parent panel.
                NucleusApp.AddFileToArchive(CType(tbl.Parent, nedFormPanel), CStr(e.Refer))

            Case EventTypes.NaploItemClick
                ' Only journals whose title starts with "CoVid" react. The first character of
                ' Refer picks the action, so Refer must not be empty, or Substring throws.
                If TypeOf sender Is Common.Naplo AndAlso CType(sender, Form).Text.StartsWith("CoVid") Then
                    Dim covNapID As String = e.Refer.Substring(0, 1)
                    Select Case covNapID
                        Case "N" ' CoVid napló (Eset-Naplo)
                            OpenTorzsKartonByRoot(e.Id)
                        Case "C" ' Dokumentum
                            OpenDocument(Nothing, e.Id, -1)
                        Case "H", "M" '' Halalozási Statisztikai adatlap, Mintavétel adatlap
                            Dim xmlstr As String = DataModel.XmlData.GetXML(e.Id)
                            If Not String.IsNullOrEmpty(xmlstr) Then
                                ' Rewriting "xmlns=" as "xmlns:ignore=" turns the default
                                ' namespace into an unused prefix, so the elements carry no
                                ' namespace and unprefixed names in the stylesheet match them.
                                Using bfm As New Common.WebViewForm(e.Refer, Nothing, xmlstr.Replace("xmlns=", "xmlns:ignore="),
                                                                  StructuredDocs.GetXSLT(e.Refer), CStr(e.Content))
                                    bfm.ShowDialog()
                                End Using
                            End If
                    End Select
                End If

                'Naplo side bar
            Case EventTypes.SideBarButtonClick
                ' CoVid and Prax journals are told apart by their title prefix. The wait cursor is
                ' set around the CoVid actions only.
                If TypeOf sender Is Common.Naplo Then
                    Dim nap As Common.Naplo = CType(sender, Common.Naplo)
                    If nap.Text.StartsWith("CoVid") Then
                        nap.Cursor = Cursors.WaitCursor
                        Select Case e.Refer
                            Case "BtnAdd"
                                ' Adding reads the key from column 1 of the selected row, while
                                ' deleting reads column 0 and requires a positive ID plus
                                ' confirmation.
                                Dim rk As Object = nap.GetSelectedRecKey(1)
                                If rk IsNot Nothing Then NewCoVidStat(CLng(rk), nap)
                            Case "BtnDel"
                                Dim cid As Long = CLng(nap.GetSelectedRecKey(0))
                                If cid > 0 AndAlso NucleusApplication.ShowYesNoQuestion("Eset törlése", "Biztos, hogy törli az eset adatait?<br/><br/>Csak a téves rögzítéseket szabad törölni. Az eset lezárása a CoVid dialógus ablakban lehetséges.", nap) Then
                                    NucleusApp.DeleteCoVidCase(cid, nap)
                                End If
                            Case "BtnPrint"
                                NucleusApplication.PrintCoVidLista(nap.GridData, "")
                        End Select
                        nap.Cursor = Cursors.Arrow
                    ElseIf nap.Text.StartsWith("Prax") Then
                        Select Case e.Refer
                            Case "BtnPrint"
                                ' The report header is the journal's start and end date, each in
                                ' year.month.day form, joined by " - ".
                                NucleusApplication.PrintPraxKozReport(nap.GridData, String.Format("{0:yyyy.MM.dd} - {1:yyyy.MM.dd}", nap.StartDate, nap.EndDate))

                        End Select
                    End If

                ElseIf TypeOf sender Is Common.TreeNaplo Then
                    Dim eDn As Common.TreeNaplo = CType(sender, Common.TreeNaplo)
                    If eDn.Text.StartsWith("eDok") Then
                        ' The eDoc client is obtained only after the EESZT check passes. Send,
                        ' revoke and check disable the journal before the call starts, while
                        ' opening a document leaves it enabled.
                        If IsEESZTOK(False) Then
                            Dim edoc As eDocClient = EESZT.GetEDocClient()
                            Select Case e.Refer
                                Case "BtnAdd"
                                    If NucleusApplication.ShowYesNoQuestion("eDokumentum beküldése", "Biztos, hogy elindítja az eDokumentum beküldését?", eDn) Then
                                        eDn.Enabled = False
                                        edoc.SendEDoc(e.Id)
                                    End If
                                Case "BtnDel"
                                    If NucleusApplication.ShowYesNoQuestion("eDokumentum viszavonása", "Biztos, hogy visszavonja a kijelölt eDokumentumot?", eDn) Then
                                        eDn.Enabled = False
                                        edoc.RevokeEDoc(e.Id)
                                    End If
                                Case "BtnCheck"
                                    NucleusApplication.ShowToast(eDn, " eDokumentum feldolgozási eredmény lekérése... ", "Black")
                                    eDn.Enabled = False
                                    edoc.CheckEDoc(e.Id, True)
                                Case "BtnPrint"
                                    edoc.OpenEDoc(e.Id)
                            End Select

                        End If
                    End If
                End If

            Case EventTypes.StructuredDataEvent
                Dim mlp As nedMultiPanel = CType(sender, nedMultiPanel)
                Select Case CType(sender, nedMultiPanel).Name
                    Case "Multi_CSALADIANAMN"
                        ' The family history block is handed to the Torzskarton that is the
                        ' content of the sender's form.
                        Dim vkp As Kartonok.Torzskarton = CType(CType(CType(sender, Control).FindForm, nedForm).Content, Kartonok.Torzskarton)
                        vkp.SetCsalAnam(mlp)
                End Select
            Case EventTypes.SaveRTFDocument
                Dim rd As RTFDocument = CType(sender, RTFDocument)
                ' Ambulatory sheets are queued as documents under their ParentID; every other
                ' saved RTF document is queued as a referral under its RecordID, with True as the
                ' last argument, where the DoubleClick branch passes False.
                If rd.DocName = "AmbLap" Then
                    EESZTQueueDocSend(rd.ParentID, e.Id)
                Else
                    EESZTQueueBeutSend(rd.RecordID, e.Id, True)
                End If
            Case EventTypes.NewRtfDocument
                Dim nrd As RTFDocument = CType(sender, RTFDocument)
                ' Only structured documents are queued for sending when created.
                If nrd.IsStructured Then
                    EESZTQueueStructDocSend(nrd.Name, nrd.RecordID, e.Id)
                End If

        End Select
    End Sub

#End Region

End Class
