' Routes UI events for the program's windows: CallBack receives every event raised by panels,
' report forms, RTF documents, list views and forms, and dispatches it by the sender's type and
' then by the message string. nedEventArgs events skip that dispatch: they go to
' NucleusApp.CallBackHandler first, and reach the local CallBackHandler only if that call returns
' False. When a panel reports "PanelCreated", this method passes itself to the panel's Initialize,
' and PanelDialog also receives it. Events from those panels and dialogs come back through this
' method. Most branches read and write panel controls by their string names and query the database
' directly.
Imports System.IO
Imports telroZo.Common
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel

Partial Public Class NucleusUGY

#Region "NucleusUGY aláprogramok"

    ''' <summary>
    ''' Single entry point for callbacks. The sender decides which group of messages applies, and
    ''' ea.Message picks the branch. A message that no branch lists for that sender type is ignored.
    ''' </summary>
    Friend Sub CallBack(ByVal sender As Object, ByVal e As EventArgs)
        ' Typed nedEventArgs never reach the message dispatch below. Every path in this block
        ' returns after at most two handler calls.
        If TypeOf e Is nedEventArgs Then
            If NucleusApp.CallBackHandler(sender, DirectCast(e, nedEventArgs)) Then
                Return
            Else
                CallBackHandler(sender, DirectCast(e, nedEventArgs))
            End If
            Return
        End If

        Dim frm As nedForms.nedForm
        Dim pnl As nedForms.nedFormPanel
        ' Any EventArgs other than nedEventArgs must be an oEventArgs. CType throws
        ' InvalidCastException for any other type.
        Dim ea As oEventArgs = CType(e, oEventArgs)

        If TypeOf sender Is nedForms.nedFormPanel Then
            ' tmpCtl is taken once for all panel messages and is read by the AltF1Pressed and
            ' F3Pressed branches.
            Dim tmpCtl As Control = CType(ea.Target, Control)
            pnl = CType(sender, nedForms.nedFormPanel)

            Select Case ea.Message
                Case "SavePanel"
                    ' SavePanel acts only for the panel named CallLog, and its form must be a
                    ' CallLog. For any other panel the branch does nothing.
                    If pnl.Name = "CallLog" Then
                        ' Nothing is written unless validation passes. On success the call log
                        ' list is refreshed from the database after the save.
                        If pnl.Validate Then
                            NucleusApp.SavePanelToDB(pnl, 0, 0)
                            CType(pnl.FindForm(), CallLog).RefreshCallLog()
                        Else
                            MsgBox("Nincs minden kötelező adat kitöltve. Kérem pótolja, majd próbálja újra!", MsgBoxStyle.Critical, "Hívásnapló")
                        End If
                        Exit Select
                    End If

                Case "BetegKereso"
                    ' The search dialog returns a patient ID. A value of zero or less means
                    ' nothing was chosen, and the panel stays unchanged.
                    Dim bid As Long = NucleusApp.AppForms.BetegKereso.ShowDlg(False)
                    If bid > 0 Then
                        CopyBetegAdatok(bid, pnl)
                    End If
                    Exit Select

                Case "SpecialKey"
                    frm = CType(pnl.FindForm(), nedForms.nedForm)
                    ' Both special-key actions need a saved card (RecID > 0). The source field
                    ' name chooses between the TAJ handler and the name handler.
                    If ea.Source = "TAJSZAM" AndAlso frm.RecID > 0 Then
                        TAJChange(frm, CType(ea.Target, nedForms.Controls.nedTextInput))
                    ElseIf ea.Source = "CSALADI_NEV" AndAlso frm.RecID > 0 Then
                        NevChange(frm)
                    End If
                    Exit Select

                Case "GeteProfil"
                    frm = CType(pnl.FindForm(), nedForms.nedForm)
                    ' An unsaved card has RecID 0, and no profile request is made for it.
                    If frm.RecID = 0 Then
                        NucleusApp.ShowWarrning("eProfil", "Az eProfil megtekintése előtt a kartont el kell menteni.", frm)
                        Exit Select
                    End If

                    ' While the request runs, the browser shows a placeholder page tinted with the
                    ' panel colour as six hex digits. For example, R=240, G=240, B=240 gives
                    ' "#F0F0F0".
                    If IsEESZTOK() Then
                        Dim wb As WebBrowser = CType(pnl.GetControl("EPROFIL", False), WebBrowser)
                        Dim clr As Drawing.Color = pnl.BackColor
                        wb.Document.Write("<!DOCTYPE html><html><body style=""background-color: #" & clr.R.ToString("X2") & clr.G.ToString("X2") & clr.B.ToString("X2") & "; font-family: Segoe UI; height: 100%""><div style=""height: 100%; width: 100%;""><p style=""height:100%; display:block; text-align:center; vertical-align:middle"">Az eProfil lekérése folyamatban van.</p></div></body></html>")
                        wb.Refresh()
                        ' Break-glass access is on only when the BREAKGL control's value is the
                        ' exact string "True". The download control is then disabled.
                        EESZTStartGetProfil(frm.RecID, wb, pnl.GetControlValue("BREAKGL") = "True")
                        pnl.GetControl("_DLNDEPROFIL", False).Enabled = False
                    Else
                        NucleusApp.ShowWarrning("eProfil", "Az eProfil megtekintéséhez be kell jelentkezni az EESZT rendszerbe.", frm)
                    End If
                    Exit Select

                Case "F1Pressed"
                    F1Lists(pnl, pnl.FindForm, ea)
                    Exit Select

                ' Selected text is read from three control types only. Any other target leaves
                ' Source empty, and no expansion happens.
                Case "AltF1Pressed"
                    Dim Source As String = ""
                    If TypeOf ea.Target Is nedForms.Controls.nedTextInput Then
                        Source = TryCast(ea.Target, nedForms.Controls.nedTextInput).SelectedText
                    ElseIf TypeOf ea.Target Is TextBox Then
                        Source = TryCast(ea.Target, TextBox).SelectedText
                    ElseIf TypeOf ea.Target Is RichTextBox Then
                        Source = TryCast(ea.Target, RichTextBox).SelectedText
                    End If
                    If Source <> "" Then
                        NucleusApp.ExpandF1Lists(tmpCtl.Name, Source)
                    End If
                    Exit Select

                Case "F2Pressed"
                    F2Lists(pnl, pnl.FindForm, ea)
                    Exit Select

                Case "F3Pressed"
                    ' F3 on the earlier-visits list opens the history popup with root 0 and needs
                    ' no TAJ lookup. That list is filled by the KorMegjelenesek dialog, which
                    ' routes its events back here.
                    If CType(ea.Target, Control).Name = "_MEGJELENESEK" Then
                        ShowHistoryPopup(0, pnl, CType(ea.Target, Control))
                        Exit Select
                    End If
                    frm = CType(pnl.FindForm, nedForms.nedForm)
                    Dim tajszam As String = frm.FindPanel("SZEMADATOK").GetControlValue("TAJSZAM")
                    ' The patient root is looked up by the TAJ number on the SZEMADATOK panel,
                    ' with single quotes doubled. Without a positive root neither popup opens.
                    Dim cartRoot As Long = CLng(NucleusApp.DBConn.RunScalarQry("SELECT ROOT FROM TAJ WHERE TAJ='" & Replace(tajszam, "'", "''") & "'"))
                    If cartRoot > 0 Then
                        Select Case tmpCtl.Name
                            ' Measurement fields open a chart of their values, and every other
                            ' field opens the history popup.
                            Case "MAGASSAG", "TESTSULY", "BMI", "PULZUS", "VERNYOMAS", "TSULY", "THOSSZ"
                                ShowChart(cartRoot, pnl, CType(ea.Target, Control))
                            Case Else
                                ShowHistoryPopup(cartRoot, pnl, CType(ea.Target, Control))
                        End Select
                    End If
                    Exit Select

                Case "PanelCreated"
                    ' Panel descriptors are cached in the resource manager by name and version. On
                    ' a cache miss the panel XML is read from the Resources table and added
                    ' together with the GUI colours.
                    If Not NucleusApp.ResMgr.GetPanel(pnl.PanelXMLName, pnl.PanelXMLVersion, pnl.Descriptor) Then
                        pnl.Descriptor = NucleusApp.ResMgr.AddPanel(pnl.PanelXMLName, pnl.PanelXMLVersion, CStr(NucleusApp.DBConn.RunScalarQry("SELECT XML FROM Resources WHERE ResourceType='nedPanel' and ResourceName='" & Replace(pnl.PanelXMLName, "'", "''") & "' and Version=" & pnl.PanelXMLVersion)), NucleusApp.GUI.Colors)
                    End If
                    If pnl.Name = "DOKUMENTUMOK" Then
                        pnl.ReadOnly = False
                    End If
                    If Not NucleusApp.GUI.RTBDefaultFont Is Nothing Then
                        pnl.DefRTBFont = NucleusApp.GUI.RTBDefaultFont
                    End If
                    ' Initialize runs after the descriptor, the editability and the font are set.
                    ' It registers this method as the panel's callback.
                    pnl.Initialize(AddressOf CallBack)

                Case "UjIrat", "BeutaloIras"
                    frm = CType(pnl.FindForm, nedForms.nedForm)
                    Dim ResLst As ResourceList
                    If ea.Message = "UjIrat" Then
                        ' New documents pass the form and the argument 2. Referrals pass no form
                        ' and the argument 1. The template is chosen from the same two resource
                        ' types in both cases.
                        ResLst = New ResourceList("Iratminták", "Válasszon az iratminták közül:", frm, "nedReport','RTFDoc", 2)
                    Else
                        ResLst = New ResourceList("Iratminták", "Válasszon az iratminták közül:", Nothing, "nedReport','RTFDoc", 1)
                    End If

                    Dim RepName As String = ResLst.ShowDlg()
                    ResLst.Dispose()
                    ' An empty name means the dialog was closed without a choice.
                    If RepName = "" Then Exit Select
                    If RepName = "BiankoRcpt" Then
                        PrintBiankoRecept(frm.ExtraID)
                    Else
                        ' Template names starting with "rtf_" open as RTF documents, and all other
                        ' names open as reports.
                        If RepName.StartsWith("rtf_") Then
                            NewRtfDoc(frm, RepName, 1, True, Nothing)
                        Else
                            NewReport(frm, RepName, 1, True, Nothing)
                        End If
                    End If

                Case "PrintERcptIg"
                    frm = CType(pnl.FindForm, nedForms.nedForm)
                    Dim frmErcpt As New nedRecept.ERcptIgazolas(frm.RecID)
                    frmErcpt.ShowDialog()
                    ' A non-empty ID string sends those prescriptions to the certificate printout.
                    ' When it is empty, the acute medication list is refreshed only if the dialog
                    ' reports that something was printed. In that case the form's Content must be
                    ' a VizsgalatiLap.
                    If frmErcpt.IDsToPrint <> "" Then
                        Dim frmErcptIg As New nedRecept.eReceptIgDoc(frm.ExtraID, OrvosAdatok, NucleusApp.AppConfig.IPrinter, frmErcpt.IDsToPrint)
                        Application.UseWaitCursor = True
                        frmErcptIg.ShowDialog()
                        frmErcptIg.Dispose()
                    Else
                        If frmErcpt.AnyPrinted Then
                            UpdateAkutGyogyszerList(CType(frm.Content, Kartonok.VizsgalatiLap))
                        End If
                    End If
                    frmErcpt.Dispose()

                Case "KorMegjelenesek"
                    frm = CType(pnl.FindForm, nedForms.nedForm)
                    Dim tajszam As String = frm.FindPanel("SZEMADATOK").GetControlValue("TAJSZAM")
                    Dim cartRoot As Long = CLng(NucleusApp.DBConn.RunScalarQry("SELECT ROOT FROM TAJ WHERE TAJ='" & Replace(tajszam, "'", "''") & "'"))
                    ' The dialog gets this method as its callback, so F3 on its "_MEGJELENESEK"
                    ' list is handled by the F3Pressed branch above.
                    Dim pd As New PanelDialog("A beteg korábbi ügyeleti megjelenései", "Megjelenesek", 0, AddressOf CallBack, True, NucleusApp.GUI.KartScale, NucleusApp.GUI.DPIScale)
                    pd.GetDialogPanel().PopulateListview("_MEGJELENESEK", CreateKezelesekList(cartRoot))
                    pd.ShowDialog()
                    pd.Dispose()
                    Exit Select

                Case "RegiVizsglapok"
                    frm = CType(pnl.FindForm, nedForms.nedForm)
                    ' The sheets are the patient's (Kartonok.ExtraID, the TAJ's Root), found as the earlier visits are; the form's ExtraID is the sheet.
                    Dim patient = NucleusApp.DBConn.DBClient.RunParametricScalar("SELECT ROOT FROM TAJ WHERE TAJ=@TAJ", "@TAJ", frm.FindPanel("SZEMADATOK").GetControlValue("TAJSZAM"))
                    ' The patient root is passed as ShowHistoryPopup's first argument, just as the
                    ' F3 branch passes cartRoot.
                    ShowHistoryPopup(CLng(patient), pnl, CType(ea.Target, Control))
                    Exit Select

                Case "ComboBoxPopulate"
                    Dim dt As DataTable
                    Dim tmp As String = ""
                    ' Only the document-type list gets built-in entries. Any other source string
                    ' is run as a query as it stands, and ea.Key is used as the default selection.
                    Select Case StringExt.Truncate(ea.Source, 12)
                        Case "Dok.típusok"
                            frm = CType(pnl.FindForm, nedForms.nedForm)
                            ' Journal forms get an extra entry for the examination sheet's own
                            ' documents. The built-in entries carry a leading space, and that
                            ' exact string, space included, becomes the default selection.
                            If frm.RootPanel = "BETEGFORGNAPLO" Then
                                dt = NucleusApp.DBConn.RunSqlToTable("SELECT ' A vizsgálati lap dokumentumai' As Code UNION SELECT ' Minden dokumentum' As Code UNION SELECT Code FROM Lists WHERE Name='Dok.típusok' ORDER BY CODE")
                                tmp = " A vizsgálati lap dokumentumai"
                            Else
                                dt = NucleusApp.DBConn.RunSqlToTable("SELECT ' Minden dokumentum' As Code UNION SELECT Code FROM Lists WHERE Name='Dok.típusok' ORDER BY CODE")
                                tmp = " Minden dokumentum"
                            End If

                        Case Else
                            dt = NucleusApp.DBConn.RunSqlToTable(ea.Source)
                            tmp = ea.Key
                    End Select

                    ' A null table leaves the combo box unbound.
                    If dt Is Nothing Then Exit Select

                    ' The table is named after the target control before it is handed to the
                    ' panel.
                    dt.TableName = TryCast(ea.Target, Control).Name
                    pnl.AddComboSource(CType(ea.Target, ComboBox), dt, tmp)
                    Exit Select

                Case "EUCardClicked"
                    ShowEUCard(pnl, CType(ea.Target, Control))
                    Exit Select

                Case "FixUpTests"
                    Dim data As String = pnl.GetControlValue("TESTSULY")
                    Dim Changed As Boolean = False
                    ' Moves a space that follows one or two leading characters to the front,
                    ' padding the value on the left. For example, "8 ,5" becomes " 8,5" and "80
                    ' ,5" becomes " 80,5". A value shorter than three characters has nothing to move.
                    If data.Length < 3 Then Exit Select
                    If data.Substring(1, 1) = " " Then
                        data = " " & data.Substring(0, 1) & data.Substring(2)
                        Changed = True
                    End If
                    ' This check runs on the already shifted value, so both checks can fire. For
                    ' example, "8  5" first becomes " 8 5" and then "  85".
                    If data.Substring(2, 1) = " " Then
                        data = " " & data.Substring(0, 2) & data.Substring(3)
                        Changed = True
                    End If
                    If Changed Then pnl.SetControlValue("TESTSULY", data)
                    Exit Select

                Case "CalcBMI"
                    Calc.BMI(CType(pnl.GetControl("BMI", False), nedForms.Controls.nedTextInput), pnl.GetControlValue("MAGASSAG"), pnl.GetControlValue("TESTSULY"))
                    Exit Select

                Case "TAJVALID"
                    Dim tajszam As String = pnl.GetControlValue("TAJSZAM")
                    ' An 11-character value starting with 6, 7 or 8 skips both the checksum check
                    ' and the duplicate lookup. Any other value that fails the check puts focus
                    ' back on the TAJ field.
                    If tajszam.Length = 11 And (Mid(tajszam, 1, 1) = "6" Or Mid(tajszam, 1, 1) = "7" Or Mid(tajszam, 1, 1) = "8") Then
                        tajszam = "000 000 000"
                    Else
                        If Not Person.TAJCheckCDV(tajszam, True) Then
                            pnl.SetFocus("TAJSZAM")
                            Exit Select
                        End If

                        If pnl.Name = "SZEMADATOK" Then
                            Dim ExtraID As Long = CLng(NucleusApp.DBConn.RunScalarQry("SELECT ExtraID FROM Kartonok WHERE RecordID=" & pnl.RecordRoot))
                            Dim TajRoot As Long = CLng(NucleusApp.DBConn.RunScalarQry("SELECT Root FROM TAJ WHERE TAJ='" & Replace(pnl.GetControlValue("TAJSZAM"), "'", "''") & "'"))
                            ' A card whose patient differs from the TAJ number's owner takes that
                            ' owner's data. For example, ExtraID 120 and TajRoot 87 show the
                            ' message and copy patient 87. A TajRoot of 0 means the number is
                            ' unknown, and nothing happens.
                            If ExtraID <> TajRoot And TajRoot > 0 Then
                                MsgBox("A megadott TAJ szám már létezik az adatbázisban!" & vbCrLf & "A személyi adatok beemelésre kerülnek!", MsgBoxStyle.OkOnly, "TAJ szám találat")
                                CopyBetegAdatok(TajRoot, pnl)
                            End If
                        End If
                    End If

                Case "DokDelete"
                    Dim tv As nedForms.Controls.nedTableView = CType(pnl.GetControl("_DOKUMENTUMOK", False), nedForms.Controls.nedTableView)
                    ' Both document actions act on the row selected in the "_DOKUMENTUMOK" table
                    ' view. Opening also passes the card's RecID.
                    NucleusApp.DokDelete(tv, tv.SelectedID)

                Case "DokScanIn"
                    NucleusApp.ScanDocument(pnl)

                Case "DokOpen"
                    frm = CType(pnl.FindForm, nedForms.nedForm)
                    Dim tv As nedForms.Controls.nedTableView = CType(pnl.GetControl("_DOKUMENTUMOK", False), nedForms.Controls.nedTableView)
                    OpenDocument(tv.SelectedID, frm.RecID)

                Case "VizsLapMakrok"
                    frm = CType(pnl.FindForm, nedForms.nedForm)
                    F2Lists(pnl, frm, ea)
                    Exit Select

                Case "BNOChanged"
                    ' The same BNO routine serves both messages: False on a change and True on an
                    ' explicit verify. The intervention-code pair below follows the same pattern.
                    ProcessTextBoxBNO(pnl, CType(ea.Target, nedForms.Controls.nedTextInput), False)
                    Exit Select

                Case "VerifyBNO"
                    ProcessTextBoxBNO(pnl, CType(ea.Target, nedForms.Controls.nedTextInput), True)
                    Exit Select

                Case "IntKodChanged"
                    ProcessTextBoxINT(pnl, False)
                    Exit Select

                Case "TovEszkChanged"
                    Dim cb As ComboBox = CType(ea.Target, ComboBox)
                    ' Index 1 shows both transport buttons. Any other index hides them, including
                    ' -1 when nothing is selected.
                    pnl.GetControl("_BETSZUT", False).Visible = (cb.SelectedIndex = 1)
                    pnl.GetControl("_MENTUT", False).Visible = (cb.SelectedIndex = 1)

                Case "VerifyIntKod"
                    ProcessTextBoxINT(pnl, True)
                    Exit Select

                Case "EllTipChanged"
                    frm = CType(pnl.FindForm, nedForms.nedForm)

                Case "PulzChanged"
                    PulzusChanged(CType(ea.Target, Control))
                    Exit Select

                Case "VernyChanged"
                    VernyomasChanged(CType(ea.Target, Control))
                    Exit Select

                Case "LazChanged"
                    LazChanged(CType(ea.Target, Control))
                    Exit Select

                Case "IrszamChanged"
                    Dim tmpFrm As Object = pnl.FindForm()
                    ' The postal-code lookup is skipped while a nedForm is still initializing. A
                    ' host that is not a nedForm is always eligible. The code must be exactly four
                    ' characters, and the town is filled in only when a row is found.
                    If (Not (TypeOf (tmpFrm) Is nedForms.nedForm AndAlso Not CType(tmpFrm, nedForms.nedForm).IsInitialized)) AndAlso Len(pnl.GetControlValue("IR_SZAM")) = 4 Then
                        Dim tmp As String = CStr(NucleusApp.DBConn.RunScalarQry("SELECT HELYSEG FROM IRSZAMJEGYZEK WHERE IRSZAM='" & Replace(pnl.GetControlValue("IR_SZAM"), "'", "''") & "'"))
                        If Not tmp Is Nothing Then
                            pnl.SetControlValue("HELYSEG", tmp)
                        End If
                    End If

                Case "KozgyogyChanged"
                    ' Order matters here: the KOZGYOGYELL call comes after HideAll, so HideAll
                    ' cannot override it.
                    If pnl.GetControlValue("KOZGYOGYELL") = "True" Then
                        pnl.ShowAll()
                    Else
                        pnl.HideAll()
                        pnl.HideControl("KOZGYOGYELL", False)
                    End If

                Case "TEKChanged"
                    ' Only RTF document hosts react. The checkbox state chooses which of two fixed
                    ' texts fills the TEK field.
                    If TypeOf pnl.FindForm Is RTFDocument AndAlso CType(ea.Target, CheckBox).Checked Then
                        CType(pnl.FindForm, RTFDocument).SetTextField("TEK", "Területi ellátásra kötelezett")
                    ElseIf TypeOf pnl.FindForm Is RTFDocument Then
                        CType(pnl.FindForm, RTFDocument).SetTextField("TEK", "Területi ellátásra NEM kötelezett")
                    End If

                Case "BetegszUt", "MentUt"
                    Dim rptName As String = "BetegSzallUt2"
                    If ea.Message = "MentUt" Then
                        rptName = "MentoUt2"
                    End If

                    Dim rootID As Long
                    Dim parentID As Long
                    ' Any host that is not a report form is cast to RTFDocument. That cast throws
                    ' for other host types.
                    If TypeOf pnl.FindForm Is nedReportForm Then
                        rootID = CType(pnl.FindForm, nedReportForm).RootID
                        parentID = CType(pnl.FindForm, nedReportForm).ParentID
                    Else
                        rootID = CType(pnl.FindForm, RTFDocument).RootID
                        parentID = CType(pnl.FindForm, RTFDocument).ParentID
                    End If

                    ' The new report is created under the host's root, takes the host's parent ID,
                    ' and gets the diagnosis and destination from the panel.
                    Dim rpt As nedReportForm = NewReport(rootID, rptName, 1, False, Nothing)
                    rpt.ParentID = parentID
                    rpt.GetReportElement("DIAG").Text = pnl.GetControlValue("BNO")
                    rpt.GetReportElement("HOVA").Text = pnl.GetControlValue("KGY_NEV")

                Case "WrongRecept"
                    MarkWrongRecepts(pnl)

                Case "UjAkutGyszer"
                    UjGyszer(pnl, "T")

                Case "TovKuldesDblClicked"
                    ' The first column of the first selected row holds the report ID, so at least
                    ' one row must be selected. Only RTF documents get their menu items
                    ' reconfigured.
                    Dim ReportID As Long = CLng(CType(ea.Target, ListView).SelectedItems(0).SubItems(0).Text)
                    Dim RF As Object = NucleusApp.OpenReport(ReportID, -1, False)
                    If Not TypeOf RF Is RTFDocument Then Exit Select
                    CType(RF, RTFDocument).ConfigureMenuItems(False, True, False)
                Case "MegjDblClicked"
                    Dim KartonId As Integer = CInt(CType(ea.Target, ListView).SelectedItems(0).SubItems(0).Text)
                    OpenKarton(KartonId)
                Case "EESZTSend"
                    ' Sending requires EESZT to be enabled and a valid login. The toast tells the
                    ' user to wait for the send to finish before printing.
                    If EESZT.EESZTFunctions.EESZTEnabled(True) Then
                        If IsEESZTOK(True) Then
                            NucleusApp.ShowToast(pnl, "<b>EESZT receptbeküldés elindítva...</b><br/>A receptek nyomtatása előtt várja meg amíg a beküldés befejeződik (státusz jelzés).", Nothing)
                            PrintRecept(sender, True, False)
                        End If
                    End If
                Case "PrintRecept"
                    PrintRecept(sender, False, True)
                Case "PrintRecept2"
                    ' After confirmation, the selected prescriptions are marked as printed without
                    ' a printout, as the prompt text states.
                    If MsgBox("Biztos, hogy a kijelölt recepteket tényleges kinyomtatás nélkül nyomtatottnak akarja jelöltni?" & vbCrLf & "Ezt csak akkor használja, ha kézzel kiadott receptet akar dokumentálni!", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
                        PrintRecept(sender, False, False)
                    End If
                Case "ReceptUjra"
                    ' The prescription is reopened in the medication panel of the open card form
                    ' for this record's parent. That form, the list and a selected row must all
                    ' exist.
                    Dim myff As nedForms.nedForm = CType(NucleusApp.FormMgr.FindForm(FormManager.FormTypes.frmKarton, pnl.RecordParent), nedForms.nedForm)
                    Dim myl As nedForms.nedListView = CType(pnl.GetControl("_KOR_GYOGYSZEREK", False), nedForms.nedListView)
                    If Not myff Is Nothing AndAlso Not myl Is Nothing AndAlso myl.SelectedItems.Count > 0 Then
                        Dim SelectedItem As ListViewItem = myl.SelectedItems(0)
                        OpenRecept(myff.FindPanel("GYOGYSZERELES"), CLng(SelectedItem.SubItems(0).Text), CStr(SelectedItem.Tag), True)
                    End If
                Case "DelRecept"
                    frm = CType(pnl.FindForm(), nedForms.nedForm)
                    Dim tv As nedForms.Controls.nedTableView = Nothing
                    tv = CType(pnl.GetControl("_AKT_GYOGYSZ", False), nedForms.Controls.nedTableView)
                    If tv Is Nothing Then Exit Select
                    ' A missing table view or an empty selection ends the branch before any
                    ' delete.
                    Dim rec As GyogyszerRec = CType(tv.SelectedRecord, GyogyszerRec)
                    If rec Is Nothing Then Exit Select
                    DelRecept(CType(sender, nedForms.nedFormPanel), rec.ID)
                Case "UjVizsgalat"
                    frm = CType(pnl.FindForm, nedForms.nedForm)
                    UjVizsgalatiLap(frm.ExtraID)
                    Exit Select

                Case "KBSZ_CHG"
                    ' An empty input leaves ERT_KOD unchanged. For the BETU source the input
                    ' replaces the character at index 5: "ABCDE1XYZW07" with "Q" becomes
                    ' "ABCDEQXYZW07". ERT_KOD must be at least six characters here.
                    If CType(ea.Target, nedForms.Controls.nedTextInput).Text = "" Then Exit Select
                    Dim MyRFF As nedReportForm = CType(pnl.FindForm, nedReportForm)
                    Dim MyKT As TextBox = CType(MyRFF.GetReportElement("ERT_KOD"), TextBox)

                    If ea.Source = "BETU" Then
                        MyKT.Text = MyKT.Text.Substring(0, 5) & CType(ea.Target, nedForms.Controls.nedTextInput).Text & MyKT.Text.Substring(6)
                        ' The search takes the first six characters of the code and looks for the
                        ' KABSZREND document under this root that contains them. Descending ID
                        ' order puts the newest match first, and its six attributes then fill the
                        ' form.
                        Dim KBSZREND As String = CStr(NucleusApp.DBConn.RunScalarQry("SELECT D2.XML FROM Dokumentumok D1 INNER JOIN Data D2 ON D1.ReportRecordID = D2.ID WHERE D1.ReportName='KABSZREND' AND D1.Root = " & MyRFF.RootID & " AND D2.XML LIKE '%ERT_KOD=""" & Replace(MyKT.Text.Substring(0, 6), "'", "''") & "%' ORDER BY D1.ID Desc"))
                        If Not KBSZREND Is Nothing Then
                            MyRFF.GetReportElement("VENY_KIALL_DAT").Text = XmlFunctions.GetXMLAttribute(KBSZREND, "VENY_KIALL_DAT")
                            MyRFF.GetReportElement("KABSZER").Text = XmlFunctions.GetXMLAttribute(KBSZREND, "KABSZER")
                            MyRFF.GetReportElement("ADAGOLAS").Text = XmlFunctions.GetXMLAttribute(KBSZREND, "ADAGOLAS")
                            MyRFF.GetReportElement("GYAKORISAG").Text = XmlFunctions.GetXMLAttribute(KBSZREND, "GYAKORISAG")
                            MyRFF.GetReportElement("ALK_MENNY").Text = XmlFunctions.GetXMLAttribute(KBSZREND, "ALK_MENNY")
                            MyRFF.GetReportElement("GYOGYSZERTAR").Text = XmlFunctions.GetXMLAttribute(KBSZREND, "GYOGYSZERTAR")
                        End If
                    Else
                        ' Otherwise the first ten characters are kept and the input plus one is
                        ' appended as two digits. For example, "7" gives "08" and "99" gives "00".
                        ' The input must parse as Int16.
                        MyKT.Text = MyKT.Text.Substring(0, 10) & Right("0" & Convert.ToString(Convert.ToInt16(CType(ea.Target, nedForms.Controls.nedTextInput).Text) + 1), 2)
                    End If

            End Select
        Else
            If TypeOf sender Is nedReportForm Then
                Select Case ea.Message
                    Case "SaveReport"
                        SaveReport(CType(sender, nedReportForm))
                    Case "F1Pressed"
                        ' For report forms the F1 target is passed in the panel position and the
                        ' sender is passed as the form.
                        F1Lists(ea.Target, sender, ea)
                    Case "F2Pressed"
                        ReportF2(CType(sender, nedReportForm), CType(ea.Target, RichTextBox), ea.Source)
                End Select
            ElseIf TypeOf sender Is RTFDocument Then
                Select Case ea.Message
                    Case "SaveReportToDB"
                        Dim rd As RTFDocument = CType(sender, RTFDocument)
                        SaveDoc(rd)
                        ' A PDF is created only when EESZT is enabled.
                        If EESZT.EESZTFunctions.EESZTEnabled(False) Then
                            rd.CreatePDF(True)
                        End If
                    Case "SaveReportCopyToDB"
                        SaveReportCopy(sender)
                    Case "F1Pressed"
                        Dim rd As RTFDocument = CType(sender, RTFDocument)
                        ' The context menu lists the BEUT_SABLON values in sorted order.
                        Dim lst As List(Of String) = NucleusApp.DBConn.RunSqlToList("SELECT Value FROM LISTS WHERE Name='BEUT_SABLON' ORDER BY Value")
                        rd.ShowContextMenu(lst, False)
                    Case "RtfDocMenuItemClick"
                        RtfDocMenuItemClick(CType(sender, RTFDocument), ea.Source)
                    Case "SaveReport", "SaveReportCopy"
                        Dim rd As RTFDocument = CType(sender, RTFDocument)
                        Dim tod As New List(Of String) From {"Vizsgálati lap"}
                        ' SaveReport removes the previously archived record once the new one is
                        ' archived, so the archive keeps one version. SaveReportCopy skips the delete
                        ' and adds another record.
                        Dim oldID As Long = rd.RecordID
                        ' Document properties are set first, and the archive call then reads the
                        ' document's type and title. ea.Source is the path of the file being
                        ' archived, and the date is passed as yyyy.MM.dd text.
                        rd.SetDocProperties(tod, "Vizsgálati lap", "Szakorvosi vizsgálati lelet")
                        rd.RecordID = NucleusApp.AddFileToArchive(rd.RootID, rd.ParentID, ea.Source, rd.DocumentType, rd.DocumentTitle, Today.ToString("yyyy.MM.dd"), 0)
                        ' The local file is deleted only after a positive archive ID. Otherwise
                        ' RecordID becomes 0, so the next SaveReport has no earlier record to
                        ' delete and the file at ea.Source is left in place.
                        If rd.RecordID > 0 Then
                            If ea.Message = "SaveReport" AndAlso oldID > 0 Then NucleusApp.DokDelete(Nothing, oldID)
                            System.IO.File.Delete(ea.Source)
                            NucleusApp.ShowInfo("A dokumentum elmentésre került.", CType(sender, Form))
                        Else
                            rd.RecordID = 0
                        End If
                End Select
            ElseIf TypeOf sender Is nedForms.nedListView Then
                Select Case ea.Message
                    Case "DeleteTovKuld"
                        frm = CType(CType(sender, nedForms.nedListView).FindForm(), nedForms.nedForm)
                        ' Bit 2 of the card status blocks deletion. For example, status 3 gives 3
                        ' And 2 = 2 and shows the message, while status 1 gives 0 and deletes.
                        If (CInt(NucleusApp.DBConn.RunScalarQry("SELECT Status FROM Kartonok WHERE RecordID=" & CStr(frm.RecID))) And 2) = 2 Then
                            MsgBox("A beutaló már lejelentésre került, így nem törölhető!", MsgBoxStyle.Exclamation, "Beutaló törlése")
                        Else
                            DeleteTovKuldes(CType(sender, nedForms.nedListView))
                        End If
                    Case "BNOListChanged"
                        ' The BNO list is reprocessed with a fresh nedEventArgs of type None.
                        ProcessListViewBNO(CType(sender, nedForms.nedListView), New nedEventArgs(EventTypes.None))
                End Select
            ElseIf TypeOf sender Is nedForms.nedForm Then
                frm = CType(sender, nedForms.nedForm)
                Select Case ea.Message
                    Case "UjReport"
                        ' ea.Source names the report, and ea.Key must convert to an Integer for
                        ' CInt.
                        NewReport(frm, ea.Source, CInt(ea.Key), True, Nothing)
                End Select
            End If
        End If
    End Sub

#End Region

End Class
