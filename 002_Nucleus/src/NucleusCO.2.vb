' Routes UI events from forms, panels, table views, journals and RTF documents to NucleusCO's
' actions through a single handler, CallBackHandler. It first switches on the event type, then on
' a form's root panel, a panel or table view name, or the event's Refer string to pick the
' routine. Each event branch casts the sender to the type it expects, such as nedForm,
' nedFormPanel, nedTableView, Naplo, TreeNaplo or RTFDocument. Database access, global options and
' the GUI DPI scale all come from the shared NucleusApp object. EESZT work goes to the
' EESZTQueue…, EESZTStart… and EESZTFunctions routines rather than being done here.
Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.Common.DataModel.Kartonok
Imports telroZo.Nucleus.EESZT
Imports telroZo.Nucleus.nedRecept

Partial Public Class NucleusCO

    ''' <summary>
    ''' Every branch trusts that the sender has the type that event implies, so a sender of another
    ''' type makes the cast throw. Branches with no matching name or Refer value do nothing.
    ''' </summary>
    Friend Sub CallBackHandler(sender As Object, e As telroZo.Common.nedEventArgs)
        Select Case e.EventType
            ' A new record is saved first, so that frm.RecID is set before the dependent lists are
            ' built from it.
            Case EventTypes.onNewRecord
                Dim frm As nedForm = CType(sender, nedForm)
                SaveForm(frm, Nothing, False)
                ' Only the employer root panel gets its workplace and job lists refilled; the "?."
                ' skips either list when its panel is missing from the form.
                If frm.RootPanel = "MUNKALTATO" Then
                    frm.FindPanel("MUNKAHELYEK")?.PopulateListview("_MUNKAHELYEK", CreateUzemegysList(frm.RecID), Nothing)
                    frm.FindPanel("MUNKAKOROK")?.PopulateListview("_MUNKAKOROK", CreateMunkakorList(frm.RecID), Nothing)
                End If

            Case EventTypes.onFormSaved
                ' Nothing happens unless the saved form yields a VizsgalatiLap that reports
                ' NeedsToResendEKat.
                Dim vl As Kartonok.VizsgalatiLap = NucleusApplication.GetVizsgalatiLap(sender)
                If vl IsNot Nothing AndAlso vl.NeedsToResendEKat Then
                    vl.SetClosed()
                    ' The sheet is marked closed before its ID is passed on for the catalogue
                    ' send.
                    EESZTQueueKatEndSend(vl.ID)
                End If

            Case EventTypes.onFormLoad
                Dim frm As nedForm = CType(sender, nedForm)
                Select Case frm.RootPanel
                    Case "BETEGFORGNAPLO"
                        ' A version 1 panel layout always prints the plain examination sheet and
                        ' never shows the choice dialog below.
                        If CType(sender, nedForm).FindPanel("BETEGFORGNAPLO").PanelXMLVersion = 1 Then
                            PrintVizsgLap(frm)
                        Else
                            ' With PrintAlkVizsg off, the opinion document prints straight away
                            ' with no dialog.
                            If NucleusApp.GlobalOptions.PrintAlkVizsg Then
                                Using dlg As New ValasztasDlg
                                    ' The dialog offers two titles; a return of 1 prints the
                                    ' examination sheet, and any other return value, including
                                    ' closing the dialog, prints the opinion.
                                    Select Case dlg.ShowDialog("Dokumentum nyomtatás", NucleusApp.GUI.DPIScale, {"Vizsgálati lap", "Alkalmassági vélemény"})
                                        Case 1
                                            PrintAlkVizsgLap(frm)
                                        Case Else
                                            PrintAlkVelemeny(frm)
                                    End Select
                                End Using
                            Else
                                PrintAlkVelemeny(frm)
                            End If
                        End If

                    Case "REGISZTER"
                        PrintTorzsKart(frm, False)
                End Select

            Case EventTypes.onDoubleClick
                ' A ListViewItem sender carries its root key in Tag, which opens the base record
                ' directly without looking at e.Id.
                If TypeOf sender Is ListViewItem AndAlso sender.Tag IsNot Nothing Then
                    OpenTorzsKartonByRoot(sender.Tag)
                Else
                    ' OpenKarton's result decides the fallback: only when it returns False and
                    ' Refer is "T" is e.Id opened as a base record root.
                    If OpenKarton(e.Id) Then

                    Else
                        If e.Refer = "T" Then OpenTorzsKartonByRoot(e.Id)
                    End If
                End If

            Case EventTypes.onPanelLoad
                Dim frmp As nedFormPanel = CType(sender, nedFormPanel)
                Select Case frmp.Name
                    Case "SZURNAPLO"
                        ' Adds a single sub-item under _BT1 with the "OLB" key to open the lab
                        ' record.
                        frmp.AddButtonSubItems("_BT1", "OLB", {"Laborkarton megnyitása"})

                    Case "GOMBOK"
                        ' Sub-items of the referral button are the template codes from the
                        ' RTFSablonokB list. The "BEU" key matches the onReportElementClick
                        ' branch, where the chosen code comes back in e.Content.
                        frmp.AddButtonSubItems("_BEUTBTN", "BEU", NucleusApp.DBConn.RunSqlToList("SELECT Code FROM lists WHERE Name='RTFSablonokB' ORDER BY Code").ToArray)

                    Case "DOKUMENTUMOK"
                        frmp.ReadOnly = False
                        ' The document panel is made editable on every form, but the toolbar is
                        ' built only when the form title is not the employer information title.
                        If frmp.FindForm.Text <> "Munkáltató információk" Then
                            Dim lst As List(Of String) = NucleusApp.DBConn.RunSqlToList("SELECT Code FROM Lists WHERE Name='Dok.típusok' ORDER BY CODE")
                            lst.Insert(0, "Minden dokumentum")
                            ' Forms titled as examination sheets get an extra first option, so the
                            ' list starts with that item, then "Minden dokumentum", then the
                            ' document types in code order.
                            If frmp.FindForm.Text.EndsWith("lati lap") Then
                                lst.Insert(0, "A vizsgálati lap dokumentumai")
                            End If
                            ' The type list becomes the toolbar drop-down; the refresh caption
                            ' goes on the toolbar button.
                            CType(frmp.GetControl("_DOKUMENTUMOK", False), nedTableView) _
                            .ShowToolBar("eHr dokumentumok", "Dok. típus:", True, "Dok.lista frissítése", lst.ToArray, Nothing)
                        End If

                    Case "GYOGYSZERELES"
                        Dim ctl As nedTableView = CType(frmp.GetControl("_ALL_GYOGYSZEREK", False), nedTableView)
                        ' Falls back to the current-medication table when the form has no
                        ' all-medication table. The ShowToolBar call below expects one of the two
                        ' to exist.
                        If ctl Is Nothing Then
                            ctl = CType(frmp.GetControl("_AKT_GYOGYSZ", False), nedTableView)
                        End If
                        ' Each menu text starts with a two-digit code ("01", "02", "03", "08"),
                        ' and "-" is a separator. These prefixes are the same values the
                        ' EESZTButtonClick branch below switches on.
                        ctl.ShowToolBar("Korábban szedett gyógyszerek", Nothing, False, "EESZT", Nothing,
                        {"01Gyógyszer felírás történet", "02Gyógyszer kiváltások ellenőrzése",
                        "03Gyógyszerfelírások lekérdezése (saját és egyéb szolgáltatók receptjei)", "-",
                        "08Státuszok frissítése"})

                    Case "ALL.GYOGYSZEREK"
                        CType(frmp.GetControl("_ALL_GYOGYSZEREK", False), nedTableView) _
                        .ShowToolBar("", Nothing, False, "EESZT", Nothing,
                        {"04eProfil frissítés", "02Gyógyszer kiváltások ellenőrzése",
                        "03Gyógyszerfelírások lekérdezése (saját és egyéb szolgáltatók receptjei)"})

                    Case "MEGJELENESEK"
                        CType(frmp.GetControl("_MEGJELENESEK", False), nedTableView) _
                        .ShowToolBar("Összes bejegyzés", Nothing, False, "EESZT", Nothing,
                        {"05eKatalógus bejegyzés (újra)küldése", "06eKatalógus bejegyzés törlése", "-", "07eKatalógus lekérdezése"})

                    Case "xTOVABBKULDESEK"
                        CType(frmp.GetControl("_TOVABBKULDESEK", False), nedTableView) _
                        .ShowToolBar("", Nothing, False, "EESZT", Nothing,
                        {"11eBeutaló (újra)küldése", "09eBeutaló törlése", "-", "10Időpontok keresése"})

                    Case "xOLTASOK"
                        CType(frmp.GetControl("OLTASOK", False), nedTableView) _
                        .ShowToolBar("Időszakos oltások", Nothing, False, "EESZT beküldés", Nothing, Nothing)

                    Case "xSZURES_LISTA"
                        CType(frmp.GetControl("SZURES", False), nedTableView) _
                        .ShowToolBar("Időszakos szűrések", Nothing, False, Nothing, Nothing, Nothing)

                    Case "xALLERGIAK"
                        CType(frmp.GetControl("_GYOGYSZ_ALLERGIAK", False), nedTableView) _
                        .ShowToolBar("Új", Nothing, False, Nothing, Nothing, Nothing)
                        CType(frmp.GetControl("_ALT_ALLERGIAK", False), nedTableView) _
                        .ShowToolBar("Új", Nothing, False, Nothing, Nothing, Nothing)
                End Select

            Case EventTypes.onReportElementClick
                Dim frm As nedForm = CType(sender, Control).FindForm
                Select Case e.Refer
                    Case "BEU"
                        Dim frmr As nedReportForm = NewReport(frm, "OrvBeut_F2", 1, True, Nothing)
                        If frmr Is Nothing Then Exit Sub
                        Dim rctl As RichTextBox = CType(frmr.GetReportElement("Szöveg"), RichTextBox)
                        ' Inserts the stored RTF template at the caret. Single quotes in the
                        ' chosen code are doubled because the code is spliced into the SQL
                        ' literal.
                        rctl.SelectedRtf = NucleusApp.DBConn.RunScalarQry("SELECT Value FROM Lists WHERE Name='RTFSablonokB' AND Code='" & Replace(CStr(e.Content), "'", "''") & "'")
                        Dim rtftext As String = rctl.Text
                        ' The field names found in the inserted text are filled with data gathered
                        ' from the report panel. ParentID is passed twice, along with RootID, and
                        ' ProcessFormFields then writes the values into the rich text.
                        Dim ff As List(Of String) = nedReportForm.GetFormFields(rtftext)
                        Dim rval As String() = CollectFormData(frmr.GetReportPanel, ff, "", frmr.ParentID, frmr.RootID, frmr.ParentID)
                        nedReportForm.ProcessFormFields(rctl, ff, rval)
                        ff.Clear()
                        frmr.ScrollToElement("Szöveg")
                End Select

            Case EventTypes.onButtonClick
                Dim tblv As nedTableView = CType(sender, nedTableView)
                ' Adds a file to the archive of the table view's parent panel, keyed by the Refer
                ' string.
                NucleusApp.AddFileToArchive(tblv.Parent, e.Refer)

            Case EventTypes.onNaploCellClick
                ' Only journals whose title starts with "Gond" react. A cell whose Refer starts
                ' with "Név" opens the person's base record; any other cell opens the examination
                ' given by Id and Content.
                If TypeOf sender Is Naplo AndAlso DirectCast(sender, Form).Text.StartsWith("Gond") Then
                    If e.Refer.StartsWith("Név") Then
                        OpenTorzsKartonByRoot(e.Id)
                    Else
                        OpenVizsgalat(e.Id, CStr(e.Content))
                    End If
                End If

            Case EventTypes.onNaploButtonClick
                If TypeOf sender Is Naplo Then
                    Dim nap As Naplo = CType(sender, Naplo)
                    If DirectCast(sender, Form).Text.StartsWith("Gond") Then
                        Select Case e.Refer
                            Case "BtnAdd"
                                ' The first key of the selected row is converted to Long and used
                                ' as the owner of the new examination sheet.
                                UjVizsgalatiLap(CLng(nap.GetSelectedRecKey(0)))
                            Case "BtnDel"
                                If NucleusApplication.ShowYesNoQuestion("Gondozás lezárása", "Biztos, hogy lezárja a kijelölt gondozást?", CType(sender, Form)) Then
                                    ' After the care episode is closed with the selected cell
                                    ' text, the journal reloads so the closed row shows at once.
                                    GondRec.GondLezaras(CLng(nap.GetSelectedRecKey(0)), nap.SelectedCellText)
                                    nap.ReloadData()
                                End If
                            Case "BtnPrint"
                                ' The merge template is read from an embedded resource stream, and
                                ' the data comes from the journal's care records. The resulting
                                ' document is fully protected.
                                Call New RTFDocument(NucleusApp.GUI.DPIScale, False, False, AddressOf CallBack).ShowMergeDocument("GONDOZASOK", New System.IO.StreamReader(System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("Nucleus.CoGondList.tx")), Nothing, NucleusApp.CollectGondozasokDS(CType(sender, Naplo)), RTFDocument.Protection.Full)
                        End Select
                    End If
                ElseIf TypeOf sender Is TreeNaplo Then
                    Dim tnap As TreeNaplo = CType(sender, TreeNaplo)
                    ' Tree journals act only when the title starts with "eDok" and
                    ' IsEESZTOK(False) succeeds; otherwise every button is ignored.
                    If tnap.Text.StartsWith("eDok") AndAlso IsEESZTOK(False) Then
                        Dim edc As eDocClient = EESZT.GetEDocClient()
                        Select Case e.Refer
                            Case "BtnAdd"
                                If NucleusApplication.ShowYesNoQuestion("eDokumentum beküldése", "Biztos, hogy elindítja az eDokumentum beküldését?", tnap) Then
                                    ' The tree is disabled before each EESZT request; the EESZT
                                    ' progress handler reloads and enables it.
                                    tnap.Enabled = False
                                    edc.SendEDoc(e.Id)
                                End If
                            Case "BtnDel"
                                If NucleusApplication.ShowYesNoQuestion("eDokumentum viszavonása", "Biztos, hogy visszavonja a kijelölt eDokumentumot?", tnap) Then
                                    tnap.Enabled = False
                                    edc.RevokeEDoc(e.Id)
                                End If
                            Case "BtnCheck"
                                ' Unlike send and revoke, the status check asks no confirmation;
                                ' it shows a toast and disables the tree.
                                NucleusApplication.ShowToast(tnap, " eDokumentum feldolgozási eredmény lekérése... ", "Black")
                                tnap.Enabled = False
                                edc.CheckEDoc(e.Id, True)
                            Case "BtnPrint"
                                edc.OpenEDoc(e.Id)
                        End Select
                    End If
                End If

            Case EventTypes.onEESZTSend
                Dim rdoc As RTFDocument = CType(sender, RTFDocument)
                ' "AmbLap" documents are sent as an "ES" document keyed by the parent ID. Every
                ' other document is treated as a referral keyed by its RecordID.
                If rdoc.DocName = "AmbLap" Then
                    EESZTQueueDocSend("ES", rdoc.ParentID, e.Id)
                Else
                    EESZTQueueBeutSend(rdoc.RecordID, e.Id, True)
                End If

            Case EventTypes.onCellClick
                If e.Refer = "Felírás" Then
                    ' A single click and a double click on the "Felírás" column call the same
                    ' routine; only the Boolean differs (False here, True for a double click).
                    Gyogyszereles.ProcessGyogyszClick(CType(sender, nedTableView), False, CType(e.Content, GyogyszerRec))
                End If

            Case EventTypes.onCellDoubleClick
                If e.Refer = "Felírás" Then
                    Gyogyszereles.ProcessGyogyszClick(CType(sender, nedTableView), True, CType(e.Content, GyogyszerRec))
                End If

            Case EventTypes.onButtonAndMenuClick
                Dim tblv As nedTableView = CType(sender, nedTableView)
                Select Case tblv.Name
                    Case "_ALL_GYOGYSZEREK", "_AKT_GYOGYSZ"
                        Dim gyr As GyogyszerRec = CType(e.Content, GyogyszerRec)
                        Dim at As String
                        ' "A" marks a permanent medication and "T" any other, and this flag is
                        ' passed to OpenRecept.
                        If gyr.Allando Then at = "A" Else at = "T"

                        ' The clicked column picks the action. "Felírás" runs the prescription
                        ' click, "EESZT" does nothing, and any other column opens the
                        ' prescription.
                        If tblv.TableControl.GetClickedColumnnName = "Felírás" Then
                            Gyogyszereles.ProcessGyogyszClick(CType(sender, nedTableView), False, CType(e.Content, GyogyszerRec))
                        ElseIf tblv.TableControl.GetClickedColumnnName = "EESZT" Then

                        Else
                            OpenRecept(tblv.Parent, gyr.ID, at, False)
                        End If

                    Case "_MEGJELENESEK"
                        If tblv.SelectedID > 0 Then
                            OpenKarton(tblv.SelectedID)
                        End If

                    Case "_TOVABBKULDESEK"
                        NucleusApp.OpenReport(tblv.SelectedID, -1, NucleusApp.GlobalOptions.AutoSave)

                    Case "_OLTASOK"

                    Case "GYSELIST"
                        ' The detail popup is skipped while a text input in the table view has
                        ' focus.
                        If TypeOf tblv.ActiveControl IsNot nedTextInput Then
                            Dim gdc As Object = New GyogyszDetailCtl
                            ' The ID is the second column of the first selected row, or "" when
                            ' nothing is selected; an empty ID opens no popup.
                            Dim id As String = If(DirectCast(CType(sender, nedTableView).TableControl, ListView).SelectedItems.Count > 0, DirectCast(CType(sender, nedTableView).TableControl, ListView).SelectedItems(0).SubItems(1).Text, "")
                            If id.Length > 0 Then
                                gdc.UpdateContent(id)
                                NucleusApplication.ShowPopup(gdc, CType(sender, nedTableView))
                            End If

                        End If
                End Select

            Case EventTypes.onToolBarButtonClick
                Dim tblv As nedTableView = CType(sender, nedTableView)
                Select Case tblv.Name
                    Case "OLTASOK"
                        EESZTQueueProAddOlt(tblv)
                End Select

            Case EventTypes.EESZTButtonClick
                Dim tblv As nedTableView = CType(sender, nedTableView)
                Select Case e.Refer
                    Case "01"
                        Riports.ReceptHist(tblv.Parent)
                    Case "02" ' kiváltás check
                        ' The patient ID comes from the content of the form that hosts the table
                        ' view.
                        EESZTStartCheckGyKiv(CType(sender, nedTableView), CType(CType(sender, Control).FindForm(), nedForm).Content.PID)
                    Case "03", "07"
                        ' The TAJ is looked up by the patient ID, and the numeric ID is
                        ' concatenated into the query.
                        Dim taj As String = NucleusApp.DBConn.RunScalarQry("SELECT TAJ FROM TAJ WHERE Root=" & CType(CType(sender, Control).FindForm, nedForm).Content.PID.ToString)
                        ' "03" opens the dialog in mode 2 and "07" in mode 0. The document panel
                        ' button further down uses mode 1.
                        If e.Refer = "03" Then OpenEHRDlr(2, taj) Else OpenEHRDlr(0, taj)
                    Case "04"
                        EESZTQueueProAddRec(CType(sender, nedTableView))
                    Case "05" ' katalógus újraküldés
                        EESZTQueueKatReSend(CType(sender, nedTableView))
                    Case "06" ' katalógus delete
                        ' Deleting needs EESZT enabled, a selected row with a positive ID, and a
                        ' confirmation. Failing any of these leaves the table unchanged.
                        If EESZTFunctions.EESZTEnabled(False) AndAlso tblv.SelectedID > 0 Then
                            If NucleusApplication.ShowYesNoQuestion("eKatalógus törlése", "Biztos, hogy törli a katalógusbejegyzést az EESZT-ből?", Nothing) Then
                                EESZTStartKatDelete(CType(sender, nedTableView))
                            End If
                        End If
                    Case "08" ' státusz frissítés
                        UpdateGyogyszerLists(CType(sender, Control).Parent)
                    Case "09" ' beutaló delete
                        If EESZTFunctions.EESZTEnabled(False) AndAlso tblv.SelectedID > 0 Then
                            If NucleusApplication.ShowYesNoQuestion("eBeutaló törlése", "Biztos, hogy törli az eBeutalót az EESZT-ből?", Nothing) Then
                                EESZTFunctions.StartBeuDelete(EESZT, tblv)
                            End If
                        End If
                    Case "10" ' időpont foglalás
                        NucleusApplication.ShowInfo("Időpont foglalás", "Ez a funkció jelenleg nem elérhető.", Nothing)
                    Case "11" ' beutaló újraküldés
                End Select

            Case EventTypes.onPanelButtonClick
                Dim tblv As nedTableView = CType(sender, nedTableView)
                With tblv
                    Select Case .Name
                        Case "_ALL_GYOGYSZEREK", "_ALT_ALLERGIAK", "_GYOGYSZ_ALLERGIAK"
                        Case "_DOKUMENTUMOK"
                            ' The TAJ is read from the record root of the panel that holds the
                            ' table.
                            OpenEHRDlr(1, Person.GetTAJ(CType(.Parent, nedFormPanel).RecordRoot))
                        Case "SZURES", "OLTASOK"
                            Dim ctl As nedListView = tblv.TableControl
                            Dim frm As nedForm = CType(tblv.FindForm(), nedForm)
                            Dim pdt As Person = CType(frm.Content, Kartonok.VizsgalatiLap).PersonalData
                            If tblv.Name = "SZURES" Then
                                ' For a child under one year, the screening list is replaced by a
                                ' fixed set of rows, and F2Lists is not called.
                                If pdt.Eletkor(DateIntervals.year) < 1 Then
                                    CType(ctl, ListView).Items.Clear()
                                    CType(ctl, ListView).Items.Add(New ListViewItem({"010", "Testi fejlettség vizsgálata", ""}))
                                    CType(ctl, ListView).Items.Add(New ListViewItem({"020", "Teljes fizikális vizsgálat - fejlődési rendellenesség szűrése", ""}))
                                    CType(ctl, ListView).Items.Add(New ListViewItem({"030", "Idegrendszer vizsgálata", ""}))
                                    CType(ctl, ListView).Items.Add(New ListViewItem({"040", "Pszichomotoros és mentális fejlődés vizsgálata", ""}))
                                    CType(ctl, ListView).Items.Add(New ListViewItem({"050", "Érzékszervek működésének vizsgálata", ""}))
                                    CType(ctl, ListView).Items.Add(New ListViewItem({"060", "Mozgásszervi vizsgálat", ""}))
                                    CType(ctl, ListView).Items.Add(New ListViewItem({"061", "Csípőficam szűrése", ""}))
                                    ' The 070 row is added only when Nem is "1". Seven rows remain
                                    ' for any other value; for "1" there are eight.
                                    If pdt.Nem <> "1" Then Exit Sub
                                    CType(ctl, ListView).Items.Add(New ListViewItem({"070", "Rejtettheréjűség vizsgálata", ""}))
                                    Exit Sub
                                End If
                            End If
                            ' Patients aged one year or more, and every OLTASOK click, fill the
                            ' list through F2Lists with the table control and the table name.
                            F2Lists(tblv.Parent, CType(tblv.FindForm, nedForm), New telroZo.Common.oEventArgs("", ctl, tblv.Name))
                    End Select
                End With

            Case EventTypes.onDeleteTableRow
                Dim tblv As nedTableView = CType(sender, nedTableView)
                With tblv
                    Select Case .Name
                        Case "_MEGJELENESEK"
                            ' Setting Cancel stops the table view's own row removal; this handler
                            ' does any deletion itself.
                            e.Cancel = True
                            If NucleusApp.DeleteKarton(tblv) Then
                                ' The selected ID is passed negated, so ID 42 becomes -42, and
                                ' this runs only after DeleteKarton returns True.
                                StructuredDocs.RemoveRAT(NucleusApp, tblv, EESZT, -1 * tblv.SelectedID)
                            End If

                        Case "_TOVABBKULDESEK"
                            e.Cancel = True
                            Dim frm As nedForm = CType(tblv.FindForm, nedForm)
                            If CInt(NucleusApp.DBConn.RunScalarQry("SELECT Status FROM Kartonok WHERE RecordID=" & frm.RecID.ToString)) And -1 Then
                                NucleusApplication.ShowError("Beutaló törlése", "A beutaló már lejelentésre került, így nem törölhető!", frm)
                            Else
                                Dim recid As Long = tblv.SelectedID
                                ' While EESZT is enabled and a "BS" task exists for the referral,
                                ' deletion is refused until it has been withdrawn from EESZT.
                                If EESZTFunctions.EESZTEnabled(True) AndAlso EESZTTaskExits("BS", recid) Then
                                    NucleusApplication.ShowError("eBeutaló törlése", "Az eBeutaló csak az EESZT-ből való visszahívást követően törölhető!", frm)
                                    Exit Sub
                                End If
                                If NucleusApplication.ShowYesNoQuestion("Beutaló törlése", "Biztos, hogy törölni akarja a beutalót?", frm) Then
                                    ' Stored data goes first, then the row is taken out of the
                                    ' table by the same ID.
                                    NucleusApp.DeleteDocAndData(recid)
                                    tblv.DeleteTableRow(recid)
                                End If
                            End If
                    End Select
                End With


            Case EventTypes.onRedraw
                Dim tblv As nedTableView = CType(sender, nedTableView)
                Select Case tblv.Name
                    Case "Gondozasok"
                        ' Redraw events are sent to NucleusApp helpers with the raw list control
                        ' and the event args; "OENOList" has no action.
                        NucleusApp.ProcessListViewBNO(tblv.TableControl, e)

                    Case "OENOList"

                    Case "ALKKORL", "KORFELT"
                        NucleusApp.ProcessJogsKorl(tblv.TableControl, e)

                End Select

            Case EventTypes.onSavePanel
                If TypeOf sender Is Naplo Then
                    If DirectCast(sender, Form).Text.StartsWith("Gond") Then
                        ' The Details array is read by position: element 0 is the grid, element 3
                        ' is cast to an Integer and element 5 to a Boolean. Only journals titled
                        ' "Gond…" are refreshed.
                        NucleusApp.RefreshFoglEuGondozasok(CType(sender, Naplo), CType(CType(e.Details, Object())(0), DevComponents.DotNetBar.Controls.DataGridViewX), CInt(CType(e.Details, Object())(3)), CBool(CType(e.Details, Object())(5)))
                    End If
                End If
        End Select

    End Sub

End Class
