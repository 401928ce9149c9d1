' Routes every UI event raised by forms, panels, table views, rich-text documents and log windows
' to the right action by switching on the event type and then on the sender's name, caption or
' root panel. Nearly every branch casts the sender to the concrete control type that raises that
' event, so a sender of another type would make the cast throw. Many branches only queue EESZT
' work (documents, catalogue entries, referrals) or open cards and dialogs. Printing branches read
' embedded RTF or TX templates from the executing assembly. Menu choices arrive as two-digit codes
' that the toolbar setup in the document-creation branch puts in front of each menu caption.
Imports System.IO
Imports System.Reflection
Imports DevComponents.DotNetBar.Controls
Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.Custom_Controls
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.Common.DataModel.Base
Imports telroZo.Nucleus.Common.DataModel.Kartonok
Imports telroZo.Nucleus.EESZT
Imports telroZo.Nucleus.NucleusApplication
Imports telroZo.Nucleus.Common.DataModel.Lists
Imports telroZo.Nucleus.nedRecept

Partial Public Class NucleusMD

    ''' <summary>
    ''' Handles each event with no return value; event types that have no case fall through and do
    ''' nothing. Reading sender.RecID and sender.Tag directly from an Object relies on late binding,
    ''' so these branches fail at run time, not at compile time, if the sender lacks the member.
    ''' </summary>
    Friend Sub CallBackHandler(sender As Object, e As nedEventArgs)
        Select Case e.EventType
            Case EventTypes.SavedForm
                SaveForm(CType(sender, nedForm), Nothing, False)
            Case EventTypes.CaseClose
                Dim v As VizsgalatiLap = GetVizsgalatiLap((sender))
                ' The case is closed only when the sheet exists, still needs its catalogue entry
                ' resent, and is not a Fizio sheet without a stored case-close date. All three
                ' conditions must hold; for a Fizio sheet whose close date is Nothing, nothing
                ' happens.
                If v IsNot Nothing AndAlso Not (TypeOf v Is Fizio AndAlso NucleusApp.GetCaseCloseDate(sender.RecID) Is Nothing) AndAlso v.NeedsToResendEKat Then
                    ' Marks the sheet closed before the close email and the queued end-of-case
                    ' send, so both of those see the closed state.
                    v.SetClosed()
                    v.SendCaseCloseEmail()
                    EESZTQueueKatEndSend(v.ID)
                End If
            Case EventTypes.eEvent
                Dim fP As nedFormPanel = CType(sender, nedFormPanel)
                ' Only a saved panel (RecordID above 0) of record type SUMMARY queues a catalogue
                ' send, keyed by the panel's root record.
                If fP.RecordID > 0 AndAlso fP.RecordType = "SUMMARY" Then EESZTQueueKatSend(fP.RecordRoot)
            Case EventTypes.CallPopup
                If TypeOf sender Is PanelHost AndAlso e.Refer = "makro" Then
                    ' The macro list is built only for a PanelHost sender asking for "makro"; an
                    ' empty or Nothing list shows no popup.
                    Dim l As List(Of String) = CreateMakroList("1")
                    If l IsNot Nothing AndAlso l.Count > 0 Then
                        ' The selection flags are added together, so a chosen item both fills the
                        ' text and calls the macro processor.
                        ShowPopup(nedPopup.ListMode.List, l, CType(sender, Control), nedPopup.SelectionAction.CallBack + nedPopup.SelectionAction.FillText, AddressOf MacroFunctions.ProcessMakro)
                        l.Clear()
                    End If
                End If
            Case EventTypes.OpenClickedItem
                ' A list item carrying a Tag opens the master card by that root. Otherwise the
                ' event's Id is opened as a card, and only if that fails and Refer is "T" is the
                ' same Id retried as a master-card root.
                If TypeOf sender Is ListViewItem AndAlso sender.Tag IsNot Nothing Then
                    OpenTorzsKartonByRoot(sender.Tag)
                ElseIf Not OpenKarton(e.Id) AndAlso e.Refer = "T" Then
                    OpenTorzsKartonByRoot(e.Id)
                End If
            Case EventTypes.PrintButtonClick
                Dim sf As nedForm = CType(sender, nedForm)
                Select Case sf.RootPanel
                    Case "BETEGFORGNAPLO", "ELLATASNAPLO"
                        ' Printing needs a saved record. The ExtraID read from Kartonok is passed
                        ' to every print routine in this branch as a late-bound Object.
                        If sf.RecID > 0 Then
                            Dim extraId = NucleusApp.DBConn.RunScalarQry(String.Format("SELECT ExtraID FROM Kartonok WHERE RecordID={0}", sf.RecID))
                            If sf.RootPanel = "BETEGFORGNAPLO" Then
                                ' Each template is read from an embedded manifest resource, so the
                                ' resource name must match the embedded file exactly; a missing
                                ' resource yields Nothing, and the StreamReader constructor then
                                ' throws.
                                NucleusApp.PrintAmbLap(sf, extraId, New StreamReader(Assembly.GetExecutingAssembly.GetManifestResourceStream("Nucleus.VLAP1.rtf")), IsEESZTOK(), EESZTForcedUse, AddressOf CallBack)
                            Else
                                ' For ELLATASNAPLO the card's Type column chooses the layout.
                                ' "CTMR" prints a radiology report; any other type asks which
                                ' document to print.
                                Select Case CStr(NucleusApp.DBConn.RunScalarQry(String.Format("SELECT Type FROM Kartonok WHERE Recordid={0}", sf.RecID)))
                                    Case "CTMR"
                                        ' With the TAJ check on, the radiology print uses the M
                                        ' template and section list
                                        ' "+DIAG|+OENO|+ADDV|+CTMR|+VELE", with both flags True.
                                        ' With it off, it uses the plain template, drops +DIAG and
                                        ' passes both flags False.
                                        If DoTAJCheck Then
                                            NucleusApp.PrintRadLelet(sf, extraId, New StreamReader(Assembly.GetExecutingAssembly.GetManifestResourceStream("Nucleus.VLAP1radM.rtf")), "+DIAG|+OENO|+ADDV|+CTMR|+VELE", True, IsEESZTOK(), EESZTForcedUse, True, AddressOf CallBack)
                                        Else
                                            NucleusApp.PrintRadLelet(sf, extraId, New StreamReader(Assembly.GetExecutingAssembly.GetManifestResourceStream("Nucleus.VLAP1rad.rtf")), "+OENO|+ADDV|+CTMR|+VELE", False, IsEESZTOK(), EESZTForcedUse, False, AddressOf CallBack)
                                        End If
                                    Case Else
                                        Using frm = New ValasztasDlg
                                            ' An OK result prints the first document type; any
                                            ' other result, including closing the dialog, prints
                                            ' the one-day final report. Both use the same VLAP1
                                            ' template.
                                            If frm.ShowDialog("Dokumentum nyomtatás", NucleusApp.GUI.DPIScale, New String() {"Kórlap", "Zárójelentés"}) = DialogResult.OK Then
                                                NucleusApp.PrintKorlap(sf, extraId, New StreamReader(Assembly.GetExecutingAssembly.GetManifestResourceStream("Nucleus.VLAP1.rtf")), IsEESZTOK(), EESZTForcedUse, AddressOf CallBack)
                                            Else
                                                NucleusApp.PrintZaroEgynapos(sf, extraId, New StreamReader(Assembly.GetExecutingAssembly.GetManifestResourceStream("Nucleus.VLAP1.rtf")), IsEESZTOK(), EESZTForcedUse, AddressOf CallBack)
                                            End If
                                        End Using
                                End Select
                            End If
                        Else
                            ' Reached when RecID is not positive, meaning the form has not been
                            ' saved yet.
                            ShowInfo("A lap nyomtatása előtt a lapot el kell menteni!", Nothing)
                        End If
                    Case "NOVERNAPLO"       'novernapló
                        PrintNoverNaplo(sf)
                    Case "REGISZTER"
                        ' The therapy-card print merges two RTF lists built from all medicines and
                        ' all aids of the patient identified by the form's ExtraID.
                        NucleusApp.PrintAmbTK(sf, New StreamReader(Assembly.GetExecutingAssembly.GetManifestResourceStream("Nucleus.TK.rtf")), nedRecept.GyszerLists.CreateAllGyListRTF(Nothing, NucleusApplication.CreateAllGyogyszerList(sf.ExtraID, False)), nedRecept.GyszerLists.CreateAllSegEszkListRTF(Nothing, Person.AllSegedeszkList(sf.ExtraID)), AddressOf CallBack)
                    Case "ESETNAPLO"      'citológiai panel nyomtatása
                        ' If the form contains a CYTLELET panel, the cytology report is printed.
                        ' Otherwise a physiotherapy report is printed with the ExtraID looked up
                        ' from Kartonok.
                        If sf.FindPanel("CYTLELET") IsNot Nothing Then
                            NucleusApp.PrinCytoLelet(sf, IsEESZTOK(), EESZTForcedUse, AddressOf CallBack)
                        Else
                            Dim extraId = NucleusApp.DBConn.RunScalarQry(String.Format("SELECT ExtraID FROM Kartonok WHERE RecordID={0}", sf.RecID))
                            NucleusApp.PrinFizioLelet(sf, extraId, New StreamReader(Assembly.GetExecutingAssembly.GetManifestResourceStream("Nucleus.VLAP2fiz.rtf")), IsEESZTOK(), EESZTForcedUse, AddressOf CallBack)
                        End If
                    Case "SZURNAPLO"
                        Using vdlg As New ValasztasDlg
                            ' OK prints only the CT report; any other dialog result prints the
                            ' complex screening report.
                            If vdlg.ShowDialog("Mit szeretne nyomtatni?", NucleusApp.GUI.DPIScale, New String() {"Csak CT lelet", "Összefogalaló lelet"}) = DialogResult.OK Then
                                PrintCTLelet(sf)
                            Else
                                PrintKomplexSzures(sf)
                            End If
                        End Using
                End Select
            Case EventTypes.CallUserControl
                ' Opens a new examination sheet only for Refer "VL", passing the event Id and the
                ' Content as a string.
                If e.Refer = "VL" Then UjVizsgalatiLap(e.Id, Nothing, CStr(e.Content))
            Case EventTypes.ListViewOpened
                Dim lV As ListView = e.Content
                ' Each list uses its first column as the identifier, and nothing happens without a
                ' selection. In ResultList, a fourth column ending in "karton" marks a master card
                ' opened by root; any other row opens as a card.
                If lV.Name = "DokList" AndAlso lV.SelectedItems.Count > 0 Then
                    OpenDocument(lV, lV.SelectedItems(0).SubItems(0).Text, 0L)
                ElseIf lV.Name = "EllList" AndAlso lV.SelectedItems.Count > 0 Then
                    OpenKarton(lV.SelectedItems(0).SubItems(0).Text)
                ElseIf lV.Name = "ResultList" AndAlso lV.SelectedItems.Count > 0 Then
                    If lV.SelectedItems(0).SubItems(3).Text.EndsWith("karton") Then
                        OpenTorzsKartonByRoot(lV.SelectedItems(0).SubItems(0).Text)
                    Else
                        OpenKarton(lV.SelectedItems(0).SubItems(0).Text)
                    End If
                End If
            Case EventTypes.CreatingDocument
                Dim fP As nedFormPanel = CType(sender, nedFormPanel)
                Select Case CType(sender, Control).Name
                    Case "VLapHDR", "BETEGFORGNAPLO", "ELLATASNAPLO"
                        ' The ID-label sub-item is added only when an ID printer is configured
                        ' (Version above -1). VLapHDR attaches it to button "_BG1-0", the other
                        ' two panels to "_BT1". The second caption is passed only when HL7 is
                        ' configured as well, otherwise Nothing.
                        If NucleusApp.IDPrinter.Version > -1 Then fP.AddButtonSubItems(IIf(CType(sender, Control).Name = "VLapHDR", "_BG1-0", "_BT1"), "LBL", "Azonosító címke nyomtatás", IIf(NucleusApp.HL7.Version > -1, "Thetis címke nyomtatás", Nothing))
                        fP.AddButtonSubItems("_INV", "LBP", "Boríték nyomtatás")
                    Case "SZURNAPLO"
                        fP.AddButtonSubItems("_BT1", "OLB", "Laborkarton megnyitása")
                        fP.AddButtonSubItems("_BT1", "KSZ", "Korábbi szűrések")
                        If NucleusApp.IDPrinter.Version > -1 Then fP.AddButtonSubItems("_BT1", "LBL", "Azonosító címke nyomtatás", IIf(NucleusApp.HL7.Version > -1, "Thetis címke nyomtatás", Nothing))
                    Case "DOKUMENTUMOK"
                        fP.ReadOnly = False
                        ' The document-type filter is not set up on the complex screening form.
                        If CType(sender, Control).FindForm.Text <> "Komplex szűrés" Then
                            Dim l As List(Of String) = NucleusApp.DBConn.RunSqlToList("SELECT Code FROM Lists WHERE Name='Dok.típusok' ORDER BY CODE")
                            ' The "all documents" entry goes first. On examination-sheet and CT/MR
                            ' forms, a sheet-only entry is then inserted ahead of it. Example:
                            ' codes [A, B] become ["A vizsgálati lap dokumentumai", "Minden
                            ' dokumentum", A, B].
                            l.Insert(0, "Minden dokumentum")
                            If CType(sender, Control).FindForm.Text = "Vizsgálati lap" Or CType(sender, Control).FindForm.Text = "CT/MR vizsgálat" Then l.Insert(0, "A vizsgálati lap dokumentumai")
                            CType(fP.GetControl("_DOKUMENTUMOK", False), nedTableView).ShowToolBar("eHr dokumentumok", "Dok. típus:", True, "Dok.lista frissítése", l.ToArray, Nothing)
                        End If
                    Case "TERHGOND"
                        fP.AddButtonSubItems("_SABL", "THS", "Gondozási adatok mentése heti sablonként")
                    Case "CYTLELET"
                        Dim cp As Control = fP.GetControl("LELET", False)
                        ' Swaps the LELET placeholder for a TXControl with the cytology template,
                        ' at the same position and 3 pixels narrower.
                        Dim txc As New TXControl With {.Name = "LELET", .TemplateName = "cytores.tx"}
                        txc.SetBounds(cp.Left, cp.Top, cp.Width - 3, cp.Height)
                        ' The placeholder is removed before the replacement with the same name is
                        ' added, and then disposed, because it is no longer in any Controls
                        ' collection.
                        CType(sender, Control).Controls.Remove(cp)
                        CType(sender, Control).Controls.Add(txc)
                        cp.Dispose()
                    Case "ADDVIZSG"
                        CType(fP.GetControl("ADDVIZSG", False), nedTableView).ShowToolBar("Vizsgálatok kapcsolása", Nothing, False, Nothing, Nothing, Nothing)
                    Case "GYOGYSZERELES"
                        Dim vw As nedTableView = CType(fP.GetControl("_ALL_GYOGYSZEREK", False), nedTableView)
                        ' Falls back to the current-medication table when the all-medications
                        ' table is absent; if neither exists, no toolbar is shown.
                        If vw Is Nothing Then vw = CType(fP.GetControl("_AKT_GYOGYSZ", False), nedTableView)
                        ' The first two characters of each menu caption are the code that
                        ' MenuSelected receives in e.Refer ("01", "02" ...). The "-" entry has no
                        ' matching code.
                        If vw IsNot Nothing Then vw.ShowToolBar("Korábban szedett gyógyszerek", Nothing, False, "EESZT", Nothing, New String() {"01Gyógyszer felírás történet", "02Gyógyszer kiváltások ellenőrzése", "03Gyógyszerfelírások lekérdezése (saját és egyéb szolgáltatók receptjei)", "-", "08Státuszok frissítése"})
                    Case "ALL.GYOGYSZEREK"
                        CType(fP.GetControl("_ALL_GYOGYSZEREK", False), nedTableView).ShowToolBar("", Nothing, False, "EESZT", Nothing, New String() {
                                       "04eProfil frissítés",
                                        "02Gyógyszer kiváltások ellenőrzése",
                                        "03Gyógyszerfelírások lekérdezése (saját és egyéb szolgáltatók receptjei)"})
                    Case "MEGJELENESEK"
                        CType(fP.GetControl("_MEGJELENESEK", False), nedTableView).ShowToolBar("Összes bejegyzés", Nothing, False, "EESZT", Nothing, New String() {
                                       "05eKatalógus bejegyzés (újra)küldése",
                                        "06eKatalógus bejegyzés törlése",
                                        "15esethez kapcsolódó eHR dokumentum törlése",
                                        "-",
                                        "07eKatalógusok lekérdezése"})
                    Case "STATUSTILES"
                        ' Fills the status tiles using the ExtraID of the form that hosts the
                        ' sender.
                        Torzskarton.SetGyStatusok(fP, fP.GetControl("STATUSTILES", False), CType(CType(sender, Control).FindForm, nedForm).ExtraID)
                    Case "xTOVABBKULDESEK"
                        CType(fP.GetControl("_TOVABBKULDESEK", False), nedTableView).ShowToolBar("", Nothing, False, "EESZT", Nothing, New String() {
                                       "11eBeutaló (újra)küldése",
                                        "09eBeutaló törlése",
                                        "-",
                                        "10Időpontok keresése"})
                    Case "xOLTASOK"
                        CType(fP.GetControl("OLTASOK", False), nedTableView).ShowToolBar("Időszakos oltások", Nothing, False, "EESZT beküldés", Nothing, Nothing)
                    Case "xSZURES_LISTA"
                        CType(fP.GetControl("SZURES", False), nedTableView).ShowToolBar("Időszakos szűrések", Nothing, False, Nothing, Nothing, Nothing)
                    Case "xALLERGIAK"
                        CType(fP.GetControl("_GYOGYSZ_ALLERGIAK", False), nedTableView).ShowToolBar("Új", Nothing, False, Nothing, Nothing, Nothing)
                        CType(fP.GetControl("_ALT_ALLERGIAK", False), nedTableView).ShowToolBar("Új", Nothing, False, Nothing, Nothing, Nothing)
                End Select
            Case EventTypes.ButtonClick
                Dim fP As nedFormPanel = CType(sender, nedFormPanel)
                Select Case e.Refer
                    Case "THS"
                        If ShowYesNoQuestion("Gondozás sablon", "Biztos, hogy elmenti az adatokat az adott heti sablonként?", Nothing) Then
                            Dim x As New DataXml(fP.CreateXML)
                            ' The week field is stripped of its " hét" suffix and becomes the
                            ' template key. Example: "12 hét" gives "12", stored as "W12".
                            Dim s As String = x("SZTERHH").ToString.Replace(" hét", "")
                            ' These fields, including the week field just read, are removed so
                            ' they are not saved into the weekly template.
                            x.Remove({"HASKORF", "PULZUS", "SZTERHH", "SF", "SZTERHN", "TESTSULY", "UHMEG", "UTMENS", "VARHSZUL", "VERNYOMAS"})
                            ' Saves under the TERHGOND panel as a CodedItem. The leading 0 and the
                            ' final True are passed as they stand.
                            Sablonok.AddOrUpdateSablonItem(0, "TERHGOND", "CodedItem", $"W{s}", x.XML, True)
                        End If
                    Case "OLB"
                        LaborForm.OpenLaborForm(fP.FindForm)
                    Case "KSZ"
                    Case "LBP"
                        Dim nF As nedForm = fP.FindForm
                        Using bn As New BoritekNyomt(nF.ExtraID)
                            bn.ShowDialog()
                        End Using
                    Case "LBL"
                        Dim nF As nedForm = fP.FindForm
                        ' The patient is loaded from the form's ExtraID before the Try, so a
                        ' failure there is not caught by the label-error handler below.
                        Dim p As Person = Person.GetPerson(nF.ExtraID, True)
                        Try
                            ' The sub-item caption chosen by the user selects the mode: the
                            ' HL7-configured caption prints the lab-request label, any other
                            ' prints patient ID labels.
                            If e.Content.StartsWith("Thetis") Then
                                ' CheckLaborReq returns label data as Base64, or Nothing while the
                                ' lab request is not yet received. Only the non-Nothing case is
                                ' decoded and printed.
                                Dim cp As String = NucleusApp.CheckLaborReq(nF.RecID)
                                If cp IsNot Nothing Then
                                    Dim l = New Etikett(NucleusApp.HL7.ConfigString)
                                    l.Print(Convert.FromBase64String(cp))
                                Else
                                    ShowInfo("Címkenyomtatás", "A laborkérés még nem került érkeztetésre a Thetis-ben.", nF)
                                End If
                            Else
                                Using dlg As New PrintQty
                                    If dlg.ShowDialog = DialogResult.OK Then
                                        ' The ID printer's Resource chooses the label class. The
                                        ' first class gets four fields with an empty last one;
                                        ' every other resource gets six fields and a label layout
                                        ' read from the database.
                                        Select Case NucleusApp.IDPrinter.Resource
                                            Case "Dymo"
                                                Dim l = New DymoLabel(NucleusApp.IDPrinter.ConfigString, NucleusApp.DBConn.GetConfig("IDLabel"))
                                                l.Print(dlg.Quantity.Value, 1, {p.Nev, p.SzulIdo, TAJ.ToTaj11(p.TAJ), ""})
                                            Case Else
                                                Dim l = New Etikett(NucleusApp.IDPrinter.ConfigString, NucleusApp.DBConn.GetDataXML("RecordType='Label' AND RecordKey='IDLabel'"))
                                                ' One serial number is drawn per confirmed dialog,
                                                ' whatever the quantity, and padded to four digits.
                                                ' Example: 7 prints as "0007", next to today's date
                                                ' in yyyy.MM.dd form and the record ID.
                                                Dim serNum As Integer = NucleusApp.DBConn.GetNewSerieNum("IDLabel")
                                                l.Print(dlg.Quantity.Value, {p.Nev, p.SzulIdo, TAJ.ToTaj11(p.TAJ), Date.Today.ToString("yyyy.MM.dd"), nF.RecID.ToString, serNum.ToString("0000")})
                                        End Select
                                    End If
                                End Using
                            End If
                        Catch
                            ' Any exception in either label path ends here; it is reported to the
                            ' user and not rethrown.
                            ShowError("Címkenyomtatás hiba", "Nem sikerült kinyomtatni az azonosító címkét!", nF)
                        End Try
                End Select
            Case EventTypes.AttachFile
                Dim tV As nedTableView = sender
                ' The file goes into the archive of the table view's parent, with e.Refer passed
                ' through.
                NucleusApp.AddFileToArchive(tV.Parent, e.Refer)
            Case EventTypes.LicChange
                If e.Refer = "ASZFOK" Then
                    ' Only the ASZFOK licence item updates pricing, using the text of the control
                    ' carried in Content.
                    SetLicPricing(sender, e.Content.Text)
                End If
            Case EventTypes.ContextPopup
                Dim oRT As RTFDocument = sender
                If oRT.DocName = "rtf_gyjav" Then
                    ' Popup choice for the drug-correction document goes by the first four
                    ' characters of the selected field name.
                    Dim ct As String = oRT.SelectedFieldName.Truncate(4)
                    Select Case ct
                        Case "GYSZ"
                            ' Lists distinct product names for the ATC code read from the sibling
                            ' field: "GYSZ" is replaced by "ATC" in the name, so GYSZ2 reads ATC2.
                            ' The value is cut to 7 characters and single quotes are doubled
                            ' before it goes into the SQL.
                            oRT.ShowPopup(New SimpleList(oRT, oRT.SelectedFieldName, "Termék", $"SELECT Distinct OEP_NEV FROM GYOGYSZ WHERE OEP_ATC='{oRT.GetTextField(oRT.SelectedFieldName.Replace("GYSZ", "ATC")).Truncate(7).Replace("'", "''")}'"), True)
                        Case Else
                            oRT.ShowPopup(New EUPontKereso(oRT, e.Refer), False)
                    End Select
                ElseIf oRT.DocName = "rtf_gysejav" Then
                    ' In the aids-correction document, the code field and its name field open the
                    ' same search popup; other fields open nothing.
                    Select Case oRT.SelectedFieldName
                        Case "BNO", "BNO_NEV"
                            oRT.ShowPopup(New BNOKeresoCtl(oRT), True)
                        Case "ISO", "ISONEV"
                            oRT.ShowPopup(New ISOKereso(oRT), True)
                    End Select
                End If
            Case EventTypes.SelectedListItem
                Dim tV As nedTableView = sender
                Select Case tV.Name
                    Case "Gondozasok", "APDIAG"
                        ' Diagnosis lists for care and APDIAG go to the shared BNO handler;
                        ' OENOList uses the local OENO handler.
                        NucleusApp.ProcessListViewBNO(tV.TableControl, e)
                    Case "OENOList"
                        ProcessListViewOENO(tV.TableControl, e)
                End Select
            Case EventTypes.ButtonClicked
                ' A single click and a double click on a "Felírás" item call the same routine and
                ' differ only in the Boolean flag.
                If e.Refer = "Felírás" Then Gyogyszereles.ProcessGyogyszClick(sender, False, e.Content)
            Case EventTypes.DoubleClicked
                If e.Refer = "Felírás" Then Gyogyszereles.ProcessGyogyszClick(sender, True, e.Content)
            Case EventTypes.ContextClick
                Dim tV As nedTableView = sender
                Select Case tV.Name
                    Case "_ALL_GYOGYSZEREK", "_AKT_GYOGYSZ"
                        Dim g As GyogyszerRec = e.Content
                        ' A permanent medication is passed to the prescription as "A", any other
                        ' as "T".
                        Dim cp As String = If(g.Allando, "A", "T")
                        ' The clicked column decides the action: "Felírás" prescribes, any other
                        ' column opens the prescription.
                        Select Case tV.TableControl.GetClickedColumnnName
                            Case "Felírás"
                                Gyogyszereles.ProcessGyogyszClick(sender, False, e.Content)
                            Case "EESZT"

                            Case Else
                                OpenRecept(tV.Parent, g.ID, cp, False)
                        End Select
                    Case "ADDVIZSG"
                        Dim iD As Long
                        ' The first column of the selected row must parse as a Long, otherwise
                        ' nothing opens. The code expects a row to be selected.
                        If Long.TryParse(CType(tV.TableControl, ListView).SelectedItems(0).Text, iD) Then
                            OpenKarton(iD)
                        End If
                    Case "_MEGJELENESEK"
                        If tV.SelectedID > 0 Then OpenKarton(tV.SelectedID)
                    Case "_TOVABBKULDESEK"
                        ' Opens the selected referral report with -1L and the global auto-save
                        ' option.
                        NucleusApp.OpenReport(tV.SelectedID, -1L, NucleusApp.GlobalOptions.AutoSave)
                    Case "_OLTASOK"

                    Case "GYSELIST"
                        ' The detail popup is skipped while a text input is active in the table,
                        ' and when there is no selection or the second column is empty.
                        If TypeOf tV.ActiveControl IsNot nedTextInput Then
                            ' The control is held as Object, so UpdateContent is a late-bound
                            ' call.
                            Dim ctl As Object = New GyogyszDetailCtl
                            Dim s As String = If(CType(tV.TableControl, ListView).SelectedItems.Count > 0, CType(tV.TableControl, ListView).SelectedItems(0).SubItems(1).Text, "")
                            If s.Length > 0 Then
                                ctl.UpdateContent(s)
                                ShowPopup(ctl, tV)
                            End If
                        End If
                End Select
            Case EventTypes.ContextMenu
                Dim tV As nedTableView = sender
                Select Case tV.Name
                    Case "OLTASOK"
                        ' Only the OLTASOK table reacts to the context menu, queuing its
                        ' vaccination records for EESZT.
                        EESZTQueueProAddOlt(tV)
                End Select
            Case EventTypes.MenuSelected
                Dim tV As nedTableView = sender
                Select Case e.Refer
                    Case "01"
                        Riports.ReceptHist(CType(tV.Parent, nedFormPanel))
                    Case "02"
                        ' The drug-dispensing check runs for the patient ID held in the form's
                        ' content.
                        EESZTStartCheckGyKiv(sender, CType(tV.FindForm, nedForm).Content.PID)
                    Case "03", "07"
                        ' The TAJ is read by the form's patient ID. Code "03" opens the eHR dialog
                        ' in mode 2, "07" in mode 0, and the documents list load further down uses
                        ' mode 1.
                        Dim tAJ As String = NucleusApp.DBConn.RunScalarQry("SELECT TAJ FROM TAJ WHERE Root=" & CType(tV.FindForm, nedForm).Content.PID.ToString)
                        If e.Refer = "03" Then OpenEHRDlr(2, tAJ) Else OpenEHRDlr(0, tAJ)
                    Case "04"
                        EESZTQueueProAddRec(sender)
                    Case "05"
                        EESZTQueueKatReSend(sender)
                    Case "06"
                        ' AndAlso short-circuits, so the confirmation is asked only when EESZT is
                        ' enabled and a row with a positive ID is selected. Codes "09" and "15"
                        ' follow the same pattern.
                        If EESZTFunctions.EESZTEnabled(False) AndAlso tV.SelectedID > 0 AndAlso ShowYesNoQuestion("eKatalógus törlése", "Biztos, hogy törli a katalógusbejegyzést az EESZT-ből?", Nothing) Then
                            EESZTStartKatDelete(sender)
                        End If
                    Case "08"
                        UpdateGyogyszerLists(tV.Parent)
                    Case "09"
                        If EESZTFunctions.EESZTEnabled(False) AndAlso tV.SelectedID > 0 AndAlso ShowYesNoQuestion("eBeutaló törlése", "Biztos, hogy törli az eBeutalót az EESZT-ből?", Nothing) Then
                            EESZTFunctions.StartBeuDelete(EESZT, tV)
                        End If
                    Case "10"
                        ShowInfo("Időpont foglalás", "Ez a funkció jelenleg nem elérhető.", Nothing)
                    Case "11"
                        EESZTQueueBEUReSend(tV)
                    Case "15"
                        If EESZTFunctions.EESZTEnabled(False) AndAlso tV.SelectedID > 0 AndAlso ShowYesNoQuestion("eHR dokumentumok törlése", "Biztos, hogy törli az eset eHR dokumentumát az EESZT-ből?", Nothing) Then
                            EESZTStarteHRDelete(sender)
                        End If
                End Select
            Case EventTypes.ListLoad
                Dim tV As nedTableView = sender
                Select Case tV.Name
                    Case "_ALL_GYOGYSZEREK", "_AKT_GYOGYSZ"
                        ' Loading either medication table reloads previous medications into the
                        ' table's parent panel.
                        Gyogyszereles.KorabbiGyogyszerek(tV.Parent)

                    Case "_ALT_ALLERGIAK"
                    Case "_GYOGYSZ_ALLERGIAK"
                    Case "_DOKUMENTUMOK"
                        Dim p As nedFormPanel = tV.Parent
                        ' Loading the documents table opens the eHR dialog in mode 1 for the TAJ
                        ' of the panel's root record.
                        OpenEHRDlr(1, Person.GetTAJ(p.RecordRoot))
                    Case "SZURES", "OLTASOK", "ADDVIZSG"
                        Dim lV As nedListView = tV.TableControl
                        Dim form As nedForm = CType(tV.FindForm, nedForm)
                        Dim p As Person = CType(form.Content, VizsgalatiLap).PersonalData
                        ' For a patient under one year, the SZURES list is replaced with fixed
                        ' screening items instead of the usual list load. The "070" item is added
                        ' only when Nem is "1".
                        If tV.Name = "SZURES" AndAlso p.Eletkor(DateIntervals.Year) < 1 Then
                            CType(lV, ListView).Items.Clear()
                            CType(lV, ListView).Items.Add(New ListViewItem(New String() {"010", "Testi fejlettség vizsgálata", ""}))
                            CType(lV, ListView).Items.Add(New ListViewItem(New String() {"020", "Teljes fizikális vizsgálat - fejlődési rendellenesség szűrése", ""}))
                            CType(lV, ListView).Items.Add(New ListViewItem(New String() {"030", "Idegrendszer vizsgálata", ""}))
                            CType(lV, ListView).Items.Add(New ListViewItem(New String() {"040", "Pszichomotoros és mentális fejlődés vizsgálata", ""}))
                            CType(lV, ListView).Items.Add(New ListViewItem(New String() {"050", "Érzékszervek működésének vizsgálata", ""}))
                            CType(lV, ListView).Items.Add(New ListViewItem(New String() {"060", "Mozgásszervi vizsgálat", ""}))
                            CType(lV, ListView).Items.Add(New ListViewItem(New String() {"061", "Csípőficam szűrése", ""}))
                            If p.Nem = "1" Then CType(lV, ListView).Items.Add(New ListViewItem(New String() {"070", "Rejtettheréjűség vizsgálata", ""}))
                        Else
                            ' Every other case of these three tables is loaded through F2Lists
                            ' with the table name as the event argument.
                            F2Lists(tV.Parent, form, New oEventArgs("", lV, tV.Name))
                        End If
                End Select
            Case EventTypes.DataProcess
                Dim tV As nedTableView = sender
                Select Case tV.Name
                    Case "_MEGJELENESEK"
                        ' Cancel is set before the delete attempt, so it stays set whether or not
                        ' the deletion succeeds.
                        e.Cancel = True
                        If NucleusApp.DeleteKarton(tV) Then
                            ' The EESZT cleanup runs only after a successful card deletion, and
                            ' gets the selected ID negated, so 42 is passed as -42.
                            StructuredDocs.RemoveRAT(NucleusApp, tV, EESZT, -1L * tV.SelectedID)
                        End If
                    Case "_TOVABBKULDESEK"
                        e.Cancel = True
                        Dim nF As nedForm = CType(tV.FindForm, nedForm)
                        ' And -1 keeps every bit of Status, so any nonzero status blocks the
                        ' deletion of the referral.
                        If (CInt(NucleusApp.DBConn.RunScalarQry("SELECT Status FROM Kartonok WHERE RecordID=" & nF.RecID.ToString)) And -1) <> 0 Then
                            ShowError("Beutaló törlése", "A beutaló már lejelentésre került, így nem törölhető!", nF)
                        Else
                            Dim id As Long = tV.SelectedID
                            ' A referral that still has a "BS" EESZT task cannot be deleted while
                            ' EESZT is enabled.
                            If EESZTFunctions.EESZTEnabled(True) AndAlso EESZTTaskExits("BS", id) Then
                                ShowError("eBeutaló törlése", "Az eBeutaló csak az EESZT-ből való visszahívást követően törölhető!", nF)
                            Else
                                If ShowYesNoQuestion("Beutaló törlése", "Biztos, hogy törölni akarja a beutalót?", nF) Then
                                    ' The document and its data are deleted before the grid row is
                                    ' removed, so the row stays when the delete throws.
                                    NucleusApp.DeleteDocAndData(id)
                                    tV.DeleteTableRow(id)
                                End If
                            End If
                        End If

                End Select
            Case EventTypes.CompleteDocument
                Dim rT As RTFDocument = sender
                If rT.DocName = "AmbLap" Then
                    ' The document name maps to a send type: AmbLap to "ES", MutLeir to "MS", Zaro
                    ' to "ZS". Any other completed document is queued as a referral send with
                    ' True.
                    EESZTQueueDocSend("ES", rT.ParentID, e.Id)
                ElseIf rT.DocName = "MutLeir" Then
                    EESZTQueueDocSend("MS", rT.ParentID, e.Id)
                ElseIf rT.DocName = "Zaro" Then
                    EESZTQueueDocSend("ZS", rT.ParentID, e.Id)
                Else
                    EESZTQueueBeutSend(rT.RecordID, e.Id, True)
                End If
            Case EventTypes.RefreshNaplo
                If TypeOf sender Is Naplo Then
                    If CType(sender, Form).Text.StartsWith("Onkocy") Then
                        ' The log's caption prefix selects the refresh routine. The oncocytology
                        ' log takes detail indexes 0, 9, 1-6 and 8 in that order; the care log
                        ' takes 0-5 and 9.
                        RefreshCytoNaplo(CType(sender, Naplo), e.Details(0), e.Details(9), e.Details(1), e.Details(2), e.Details(3), e.Details(4), e.Details(5), e.Details(6), e.Details(8))
                    ElseIf CType(sender, Form).Text.StartsWith("Terh") Then
                        NucleusApp.RefreshTerhGondozasok(CType(sender, Naplo), e.Details(0), e.Details(1), e.Details(2), e.Details(3), e.Details(4), e.Details(5), e.Details(9))
                    End If
                End If
            Case EventTypes.ItemSelected
                If TypeOf sender Is Naplo Then
                    Dim fP As Naplo = CType(sender, Naplo)
                    If CType(sender, Form).Text.StartsWith("Onkocy") Then
                        ' In the oncocytology log a selected item opens its RTF document. In the
                        ' care log a "Név" column opens the master card, any other column the
                        ' card.
                        NucleusApp.OpenRTF(e.Id)
                    ElseIf CType(sender, Form).Text.StartsWith("Terh") Then
                        If e.Refer.StartsWith("Név") Then
                            OpenTorzsKartonByRoot(e.Id)
                        Else
                            OpenKarton(e.Id)
                        End If
                    End If
                End If
            Case EventTypes.PanelToolClicked
                If TypeOf sender Is Naplo Then
                    Dim nP As Naplo = CType(sender, Naplo)
                    If CType(sender, Form).Text.StartsWith("Onkocy") Then
                        Select Case e.Refer
                            Case "BtnAdd"
                                ' A positive ID from the patient search creates an incoming
                                ' cytology report linked back to this log window; zero or less
                                ' does nothing.
                                Dim iD As Long = NucleusApp.AppForms.BetegKereso.ShowDlg(False)
                                If iD > 0 Then
                                    Dim rT As RTFDocument = NewRtfDoc(iD, "rtf_cyto14", 1, True, Nothing)
                                    rT.DocumentType = "Hozott cytológiai lelet"
                                    rT.RefObject = nP
                                End If
                            Case "BtnPrint"
                                ' The log's combo value picks the print: the two list layouts are
                                ' merged from embedded TX templates, while request sheets are
                                ' printed one by one for each selected ID.
                                Select Case nP.CbValue
                                    Case "Szalay lista"
                                        Dim r As New RTFDocument(NucleusApp.GUI.DPIScale, False, False, AddressOf CallBack)
                                        r.ShowMergeDocument("SZALAI", New StreamReader(Assembly.GetExecutingAssembly.GetManifestResourceStream("Nucleus.szalai.tx")), Nothing, CollectSzalaiDS(nP), RTFDocument.Protection.None)
                                    Case "Szűkített lista"
                                        Dim r As New RTFDocument(NucleusApp.GUI.DPIScale, False, False, AddressOf CallBack)
                                        r.ShowMergeDocument("SZUKITETT", New StreamReader(Assembly.GetExecutingAssembly.GetManifestResourceStream("Nucleus.cytonarrow.tx")), Nothing, CollectSzukitettDS(nP), RTFDocument.Protection.None)
                                    Case "Kérőlapok"
                                        For Each s As String In nP.GetSelectedIDs
                                            NucleusApp.PrintRTFDoc(s)
                                        Next
                                End Select
                            Case "BtnGrp"
                                Dim Caption As String = "eBeutaló küldése"
                                Dim cfg As New ConfigPar("CYTOHIS")
                                ' Every selected request is sent with this fixed code and its BNO
                                ' text, plus the CYTOHIS configuration's version and resource.
                                Dim CIG As String = "Z1240"
                                ' A Version of -1 means the CYTOHIS settings are missing, and
                                ' nothing is sent.
                                If cfg.Version = -1 Then
                                    ShowWarrning(Caption, "A citológiai szolgáltatásokat nyújtó HIS adatai nincsenek beállítva!", nP)
                                ElseIf IsEESZTOK(False) AndAlso ShowYesNoQuestion(Caption, "Biztos, hogy elküldi a kiválasztott kérőlapokat az EESZT eBetualón keresztül a cytológusának?", nP) Then
                                    For Each s As String In nP.GetSelectedIDs
                                        ' A send is queued only for requests whose referral data
                                        ' was created; the confirmation below is still shown even
                                        ' if some failed.
                                        If CreateTovkulData(s, CIG, GetBNOText(CIG), cfg.Version.ToString, cfg.Resource) Then
                                            EESZTQueueBeutSend(s, -1L, False)
                                        End If
                                    Next
                                    ShowInfo(Caption, "A vizsgálatkérő lapok EESZT-be való beküldése elindult!", nP)
                                End If
                            Case Else
                                NucleusApp.OnkoCytNaploFunctions(nP, e.Refer, e.Id)
                        End Select
                    ElseIf CType(sender, Form).Text.StartsWith("Terh") Then
                        Select Case e.Refer
                            Case "BtnAdd"
                                ' A new examination sheet is opened for the selected row's record
                                ' key from column 1.
                                UjVizsgalatiLap(nP.GetSelectedRecKey(1), Nothing, Nothing)
                            Case Else
                                NucleusApp.TerhGondNaploFunctions(nP, e.Refer, e.Id)
                        End Select
                    End If
                ElseIf TypeOf sender Is TreeNaplo Then
                    Dim tN As TreeNaplo = CType(sender, TreeNaplo)
                    ' eDocument actions run only for an "eDok" log and only when EESZT is usable.
                    ' The eDocument client is fetched before the button is checked.
                    If CType(sender, Form).Text.StartsWith("eDok") AndAlso IsEESZTOK(False) Then
                        Dim eD As eDocClient = EESZT.GetEDocClient
                        Select Case e.Refer
                            Case "BtnAdd"
                                If ShowYesNoQuestion("eDokumentum beküldése", "Biztos, hogy elindítja az eDokumentum beküldését?", tN) Then
                                    ' The window is disabled before each eDocument request starts;
                                    ' the EESZT progress handler reloads and enables it.
                                    CType(sender, Control).Enabled = False
                                    eD.SendEDoc(e.Id)
                                End If
                            Case "BtnDel"
                                If ShowYesNoQuestion("eDokumentum viszavonása", "Biztos, hogy visszavonja a kijelölt eDokumentumot?", tN) Then
                                    CType(sender, Control).Enabled = False
                                    eD.RevokeEDoc(e.Id)
                                End If
                            Case "BtnCheck"
                                ShowToast(tN, " eDokumentum feldolgozási eredmény lekérése... ", "Black")
                                CType(sender, Control).Enabled = False
                                eD.CheckEDoc(e.Id, True)
                            Case "BtnPrint"
                                ' Opening a document does not disable the window, unlike the send,
                                ' revoke and check actions.
                                eD.OpenEDoc(e.Id)
                        End Select
                    End If
                End If
            ' These event types are matched on purpose and ignored; event types not listed
            ' anywhere are ignored as well, since the Select has no Case Else.
            Case EventTypes.GoToForm, EventTypes.CalcelledForm, EventTypes.ApprovedForm, EventTypes.OpenRecord, EventTypes.RefreshRecord
            Case EventTypes.SignCopied, EventTypes.SelectedItemChange, EventTypes.TextInputGet
            Case EventTypes.DataLoaded, EventTypes.FieldChanged, EventTypes.CustomButton
            Case EventTypes.SetFieldAttributes, EventTypes.ValidateForm, EventTypes.ActivityLog
            Case EventTypes.CloseReport, EventTypes.CloseReports, EventTypes.CreateReportView
        End Select
    End Sub
End Class
