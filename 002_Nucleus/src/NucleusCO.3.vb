' Routes UI events raised by form panels, RTF documents, report forms, list views and forms to the
' matching handler, keyed first on the sender's type and then on the event's Message text. Events
' carrying nedEventArgs go to the application-level handler, and only when it declines to the
' class's own handler; every other event is read as oEventArgs. Panels are wired to CallBack
' itself when they are created, so their later messages return here. Most cases read context from
' the hosting nedForm (ExtraID, RecID, RootPanel, Content) and pass it to helper methods or to
' NucleusApp services, and many also run SQL directly through NucleusApp.DBConn.
Imports System.IO
Imports DevComponents.DotNetBar
Imports telroZo.Common
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.DateFunctions
Imports telroZo.Nucleus.nedRecept
Imports System.Drawing.Printing
Imports DevComponents.DotNetBar.Controls
Imports telroZo.Common.nedReports
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.Common.DataModel.Kartonok
Imports telroZo.Nucleus.EESZT

Partial Public Class NucleusCO

#Region "Custom callback function"
    ''' <summary>
    ''' Single entry point for panel, document and list events; the sender's type decides which
    ''' Select block applies, and only the first matching type branch runs, so a sender matching
    ''' none of them is ignored.
    ''' </summary>
    Private Sub CallBack(ByVal sender As Object, ByVal e As EventArgs)
        ' NucleusApp.CallBackHandler gets the first chance at nedEventArgs; when it returns False
        ' the class-level CallBackHandler handles the event instead, and nothing below runs for
        ' either.
        If TypeOf e Is nedEventArgs Then
            If Not NucleusApp.CallBackHandler(sender, CType(e, nedEventArgs)) Then CallBackHandler(sender, CType(e, nedEventArgs))
            Return
        End If
        ' Default itt kell implementálni az egyes eseményeket...

        Dim arg As oEventArgs = CType(e, oEventArgs)

        ' Panel events: arg.Source usually names the field or button that raised the event and
        ' arg.Target holds the control itself.
        If TypeOf sender Is nedFormPanel Then
            Dim panel As nedFormPanel = CType(sender, nedFormPanel)
            Select Case arg.Message

                Case "F1Pressed"    ' F1 lista lekérdezése
                    ' DIVIZIO, MUSZAK, KOLTSEGHELY and any unlisted source all reach the generic
                    ' F1 list; only the TEAOR fields and FEOR get their own selectors.
                    If arg.Source = "DIVIZIO" OrElse arg.Source = "MUSZAK" OrElse arg.Source = "KOLTSEGHELY" Then
                        F1Lists(panel, panel.FindForm, arg)
                    ElseIf arg.Source = "FO_AGAZAT" OrElse arg.Source = "UZ_TEAOR" Then
                        SelectTEAOR(panel, arg.Source)
                    ElseIf arg.Source = "FEOR" Then
                        SelectFEOR(panel, arg.Source)
                    Else
                        F1Lists(panel, panel.FindForm, arg)
                    End If
                Case "ExpFelm"  ' Expozíciós felmérés megjelenítése
                    Dim pForm As nedForm = panel.FindForm
                    Dim expWin As Expoziciok
                    ' Only the DolgExpoziciok panel is handed to the exposure dialog; every other
                    ' panel opens it with Nothing, so the dialog gets no panel to work with.
                    If panel.PanelXMLName = "DolgExpoziciok" Then
                        expWin = New Expoziciok(pForm.ExtraID, panel)
                    Else
                        expWin = New Expoziciok(pForm.ExtraID, Nothing)
                    End If
                    ' The dialog is modal, so it can be disposed as soon as ShowDialog returns.
                    expWin.ShowDialog()
                    expWin.Dispose()
                Case "VENChanged"   'Beteg választás VEN-ből
                    NucleusApp.VENEvents(sender, arg)
                Case "ValidateVEN"  'Beteg választás VEN-ből validálás
                    NucleusApp.VENValidation(sender, arg)
                Case "RendelesValt"
                    RendelesValtas(panel)
                Case "AltF1Pressed"
                    Dim SearchText As String = ""
                    ' Alt+F1 uses the selected text of whichever of the three supported text
                    ' controls raised it; any other control type, or an empty selection, leaves
                    ' SearchText empty and nothing is expanded.
                    If TypeOf arg.Target Is nedTextInput Then
                        SearchText = DirectCast(arg.Target, nedTextInput).SelectedText
                    ElseIf TypeOf arg.Target Is TextBox Then
                        SearchText = DirectCast(arg.Target, TextBox).SelectedText
                    ElseIf TypeOf arg.Target Is RichTextBox Then
                        SearchText = DirectCast(arg.Target, RichTextBox).SelectedText
                    End If
                    If (SearchText <> "") Then NucleusApp.ExpandF1Lists(arg.Target.Name, SearchText)
                Case "F2Pressed"
                    ' F2 lista lekérdezése
                    F2Lists(panel, panel.FindForm, arg)
                Case "F3Pressed"
                    Dim pForm As nedForm = panel.FindForm
                    ' The five vital-sign fields open a chart of their past values; every other
                    ' field opens the generic history popup for the same ExtraID.
                    Select Case arg.Target.Name
                        Case "MAGASSAG", "TESTSULY", "BMI", "PULZUS", "VERNYOMAS"
                            ShowChart(pForm.ExtraID, panel, arg.Target)
                        Case Else
                            ShowHistoryPopup(pForm.ExtraID, panel, arg.Target)
                    End Select
                Case "PanelCreated"
                    ' The resource manager is asked first for the panel description with this name
                    ' and version; only when it lacks it is the XML read from the Resources table
                    ' and registered, with apostrophes doubled so the name stays inside the SQL
                    ' literal.
                    If Not (NucleusApp.ResMgr.GetPanel(panel.PanelXMLName, panel.PanelXMLVersion, panel.Descriptor)) Then
                        panel.Descriptor = NucleusApp.ResMgr.AddPanel(panel.PanelXMLName, panel.PanelXMLVersion, NucleusApp.DBConn.RunScalarQry("SELECT XML FROM Resources WHERE ResourceType='nedPanel' and ResourceName='" & Replace(panel.PanelXMLName, "'", "''") & "' and Version=" & panel.PanelXMLVersion), NucleusApp.GUI.Colors)
                    End If
                    ' Táblázatos adatszerkesztés
                    If panel.Name = "DOKUMENTUMOK" Then panel.ReadOnly = False
                    ' The descriptor, ReadOnly flag and default RTF font are all set before
                    ' Initialize, and Initialize receives CallBack, so the panel's later events
                    ' are dispatched by this same method.
                    If Not (NucleusApp.GUI.RTBDefaultFont Is Nothing) Then panel.DefRTBFont = NucleusApp.GUI.RTBDefaultFont
                    panel.Initialize(AddressOf CallBack)
                Case "SpecialKey"
                    Dim pForm As nedForm = panel.FindForm

                    Select Case arg.Source
                        Case "TAJSZAM" ' TAJ számok kezelése
                            ' TAJ number changes are handled only on a form whose record already
                            ' exists (RecID above 0).
                            If arg.Source = "TAJSZAM" AndAlso pForm.RecID > 0 Then TAJChange(pForm, arg.Target)
                    End Select
                Case "DoTAJELL"
                    If NucleusApp.AppForms.TAJKonzol IsNot Nothing Then
                        Dim StatusLabel As Label = arg.Target
                        ' The label's Tag works as a one-shot flag: only a label whose Tag is
                        ' False starts a check, and setting it to True keeps a repeated event from
                        ' queuing the same TAJ numbers again.
                        If StatusLabel.Tag IsNot Nothing AndAlso StatusLabel.Tag = False Then
                            StatusLabel.Text = "TAJ ellenőrzés elindítva"
                            StatusLabel.Tag = True
                            Dim pForm As nedForm = panel.FindForm
                            ' The TAJ numbers queued for checking are read for the form's patient
                            ' (Content.PID) from the TAJ table.
                            NucleusApp.AppForms.TAJKonzol.AddTAJCheck(NucleusApp.DBConn.RunScalarQry($"SELECT TAJ FROM TAJ WHERE Root={pForm.Content.PID}"))
                        End If
                    End If
                Case "UjIrat", "BeutaloIras"
                    Dim pForm As nedForm = panel.FindForm
                    Dim tview As TreeViewDlg
                    ' Both messages open the same template tree and differ only in the last two
                    ' Boolean arguments of TreeViewDlg.
                    If arg.Message = "UjIrat" Then
                        tview = New TreeViewDlg("Iratminták", "<b>Válasszon az iratminták közül:</b>", New Size(540, 540), "nedReport','RTFDoc", False, True)
                    Else
                        tview = New TreeViewDlg("Iratminták", "<b>Válasszon az iratminták közül:</b>", New Size(540, 540), "nedReport','RTFDoc", True, False)
                    End If
                    Dim res As Tuple(Of String, Integer) = tview.ShowDlg()
                    tview.Dispose()
                    ' A cancelled dialog gives Nothing or an empty name; a chosen name with the
                    ' "rtf_" prefix opens an RTF document, any other name opens a report, each
                    ' with the integer returned by the dialog.
                    If Not (res Is Nothing) AndAlso res.Item1 <> "" Then
                        If res.Item1.StartsWith("rtf_") Then
                            NewRtfDoc(pForm, res.Item1, res.Item2, True, Nothing)
                        Else
                            NewReport(pForm, res.Item1, res.Item2, True, Nothing)
                        End If
                    End If
                Case "Apnoe"
                    Dim rootform As Form = panel.FindForm
                    Dim pRoot As Long
                    ' The root record ID comes from whichever kind of document hosts the panel;
                    ' DirectCast throws if the form is neither a nedReportForm nor an RTFDocument.
                    If TypeOf rootform Is nedReportForm Then
                        pRoot = DirectCast(rootform, nedReportForm).RootID
                    Else
                        pRoot = DirectCast(rootform, RTFDocument).RootID
                    End If
                    NewRtfDoc(pRoot, "rtf_Apnoe", 1, False, "Alvási apnoe felmérése")
                Case "ExpBejel"
                    NewRtfDoc(panel.FindForm(), "rtf_expBej", 1, False, Nothing)

                Case "VLapVisszaD"  ' visszarendelés gomb kezelése
                    VisszaMenolegesVizsgalat(panel)

                Case "BeosztUpdt"
                    ' (F2-ből jön az érték)
                    If arg.Target.Text <> XmlFunctions.GetXMLAttribute(panel.DataXML, "BEOSZTAS") Then
                        Dim pForm As nedForm = panel.FindForm
                        UpdateBeosztas(pForm.ExtraID, panel, arg.Target.Text)
                    End If
                Case "ComboBoxPopulate"
                    Dim qStr As String = ""
                    Dim keyStr As String = ""
                    Select Case arg.Source
                        ' The document type filter combo gets its entries from the Lists table;
                        ' the literal rows start with a space so ORDER BY places them first, and
                        ' keyStr preselects one of them.
                        Case "Dok.típusok" 'Okmány combo feltöltése az okmánytípusokkal - jobbra fent a megjelenítendő típusok
                            Dim pForm As nedForm = panel.FindForm
                            ' MUNKALTATO forms use the employer list 'Dok.típusok_M';
                            ' BETEGFORGNAPLO forms get an extra first entry for documents of the
                            ' current examination sheet, which is also the default there.
                            Select Case pForm.RootPanel
                                Case "MUNKALTATO"
                                    qStr = "SELECT ' Minden dokumentum' As Code UNION SELECT Code FROM Lists WHERE Name='Dok.típusok_M' ORDER BY CODE"
                                    keyStr = " Minden dokumentum"
                                Case "BETEGFORGNAPLO"
                                    qStr = "SELECT ' A vizsgálati lap dokumentumai' As Code UNION SELECT ' Minden dokumentum' As Code UNION SELECT Code FROM Lists WHERE Name='Dok.típusok' ORDER BY CODE"
                                    keyStr = " A vizsgálati lap dokumentumai"
                                Case Else
                                    qStr = "SELECT ' Minden dokumentum' As Code UNION SELECT Code FROM Lists WHERE Name='Dok.típusok' ORDER BY CODE"
                                    keyStr = " Minden dokumentum"
                            End Select
                        Case Else
                            ' For any other source, arg.Source is itself the SQL query and arg.Key
                            ' the entry to select.
                            qStr = arg.Source
                            keyStr = arg.Key
                    End Select
                    Dim qTable As DataTable = NucleusApp.DBConn.RunSqlToTable(qStr)
                    ' A failed query leaves the combo untouched; on success the table is named
                    ' after the target control before being attached.
                    If qTable Is Nothing Then Return
                    qTable.TableName = DirectCast(arg.Target, Control).Name
                    panel.AddComboSource(arg.Target, qTable, keyStr)
                Case "VisszRendTime"
                    Select Case arg.Source
                        Case "_VREND_TIME"
                            SelectVisszRendTime(panel, arg.Target)
                        Case "_NEXT_TIME"
                            SelectNextTime(panel, arg.Target)
                        ' Each fixed interval button sets the next examination that many months
                        ' ahead: 3, 6, 12, 24 or 36.
                        Case "_VT_3M"
                            SetNextVizsgTime(panel, 3)
                        Case "_VT_6M"
                            SetNextVizsgTime(panel, 6)
                        Case "_VT_1Y"
                            SetNextVizsgTime(panel, 12)
                        Case "_VT_2Y"
                            SetNextVizsgTime(panel, 24)
                        Case "_VT_3Y"
                            SetNextVizsgTime(panel, 36)
                    End Select
                Case "EUCardClicked"
                    ' Az EU kártya boxra duplán kattintva megjelenik az EU kártya tartalma kinyomtatásra
                    ShowEUCard(panel, arg.Target)
                Case "FixUpTests"
                    ' check for extra spaces between values.
                    Dim pstr = panel.GetControlValue("TESTSULY")
                    Dim found As Boolean = False
                    ' Moves a stray inner space to the front of the weight text: "6 8" becomes "
                    ' 68" and "68 " becomes " 68"; when neither of the two positions holds a space
                    ' the control is left unchanged.
                    If pstr.Substring(1, 1) = " " Then
                        pstr = " " & pstr.Substring(0, 1) & pstr.Substring(2)
                        found = True
                    End If
                    If pstr.Substring(2, 1) = " " Then
                        pstr = " " & pstr.Substring(0, 2) & pstr.Substring(3)
                        found = True
                    End If
                    If Not found Then Return
                    panel.SetControlValue("TESTSULY", pstr)
                Case "CalcBMI"
                    ' BMI is recomputed from the current height and weight values and written into
                    ' the BMI control.
                    Calc.BMI(panel.GetControl("BMI", False), panel.GetControlValue("MAGASSAG"), panel.GetControlValue("TESTSULY"))
                Case "TAJVALID" ' Megnézzuk, hogy a formátum illik-e, ha nem akkor kibabráljuk
                    ' A TAJ number failing the check-digit test sends focus back to the field; a
                    ' valid one is looked up in the TAJ table for any other root record.
                    If Person.TAJCheckCDV(panel.GetControlValue("TAJSZAM"), True) = False Then
                        panel.SetFocus("TAJSZAM")
                    Else
                        ' Megnézzük, hogy nincs-e másnál bent a TAJ szám
                        If CStr(NucleusApp.DBConn.RunScalarQry("SELECT '!' FROM TAJ WHERE TAJ='" & Replace(panel.GetControlValue("TAJSZAM"), "'", "''") & "' AND ROOT<>" & panel.RecordRoot.ToString)) = "!" Then
                            ' A duplicate TAJ only produces a warning; the value is kept, because
                            ' re-registering a former employee or linking record cards needs it.
                            MsgBox("A megadott TAJ szám már létezik az adatbázisban!" & vbCrLf & "Csak akkor folytassa, ha egy korábban kijelentkezett dolgozót akar visszajelenteni, vagy kartonokat összekapcsolni.", MsgBoxStyle.Critical, "TAJ Hiba")
                        End If
                    End If
                Case "DokDelete" 'Dokumentum törlése (hozzáadva a szervező panelhez)
                    Dim tv As nedTableView = panel.GetControl("_DOKUMENTUMOK")
                    NucleusApp.DokDelete(tv, tv.SelectedID)
                Case "DokScanIn" ' Dokumentum szkennelések
                    NucleusApp.ScanDocument(panel)
                Case "DokOpen" ' Dokumentum megnyitása
                    Dim pForm As nedForm = panel.FindForm
                    Dim tv As nedTableView = panel.GetControl("_DOKUMENTUMOK")
                    ' The selected document is opened with the form's record ID only on
                    ' BETEGFORGNAPLO forms; every other form passes 0.
                    If pForm.RootPanel = "BETEGFORGNAPLO" Then
                        OpenDocument(tv, tv.SelectedID, pForm.RecID)
                    Else
                        OpenDocument(tv, tv.SelectedID, 0)
                    End If
                Case "UjOltas"
                    UjOltas(panel)
                Case "TorlOltas"
                    TorlOltas(panel)
                Case "TKMegujitas" 'Torzskarton emékeztető új időpont (Munkavédelmi oktatás, stb)
                    Dim pForm As nedForm = panel.FindForm
                    KartonMegujitas(pForm)
                Case "TKJavitas" 'Törzsadatlap javítás
                    Dim pForm As nedForm = panel.FindForm
                    TorzsAdatJav(pForm)
                Case "TorzsLapMakrok", "VizsLapMakrok", "AlkLapMakrok"
                    Dim pForm As nedForm = panel.FindForm
                    F2Lists(panel, pForm, arg)
                Case "TKKijelentkezes"
                    Kijelentkezes(panel)
                Case "TKStatusChange"
                    ChangeStatus(panel)
                Case "MTStatusChange"
                    ChangeMTStatus(panel)
                Case "OpenLaborForm"
                    LaborForm.OpenLaborForm(panel.FindForm)
                Case "OpenTorzsk"
                    Dim pForm As nedForm = panel.FindForm
                    OpenTorzsKartonByRoot(pForm.ExtraID)
                Case "BetegNaptar" ' Munkaidő összesítő bárhonnan előhozható naptár
                    Dim pForm As nedForm = panel.FindForm
                    BetegNaptar(pForm.ExtraID)
                Case "CsokMkpChanged" ' Csoportos munkakör kényszerített adatbeírás
                    ' The CSOK_MK checkbox shows or hides both the label and the input for
                    ' CSOK_MERTEK together.
                    Dim chk As CheckBox = panel.GetControl("CSOK_MK")
                    panel.HideControl("_CSOK_MERTEK", Not chk.Checked)
                    panel.HideControl("CSOK_MERTEK", Not chk.Checked)
                Case "AlkVelChanged" ' Alkalmassági vélemény változása
                    ' These two opinions fix the next-examination date and lock all inputs that
                    ' could change it; any other opinion re-enables the same seven controls.
                    If arg.Target.Text = "NEM ALKALMAS" OrElse arg.Target.Text = "VIZSGÁLAT FOLYAMATBAN" Then
                        Dim pForm As nedForm = CType(panel.FindForm, nedForm)
                        Dim recId As Long = pForm.RecID
                        ' Letiltjuk a vizsg dátum és vsgtípus beírást
                        panel.GetControl("NEXTDATE").Enabled = False
                        ' An unsaved record (RecID 0) gets today in the "yyyy.MM.dd 08:00" form; a
                        ' saved one gets the Created time of its DATA row, so the date stays
                        ' stable across edits.
                        If recId = 0 Then
                            panel.GetControl("NEXTDATE").Text = Today.ToString("yyyy.MM.dd 08:00")
                        Else
                            panel.GetControl("NEXTDATE").Text = DirectCast(NucleusApp.DBConn.RunScalarQry("SELECT Created FROM DATA WHERE ID=" & recId.ToString), Date).ToString("yyyy.MM.dd HH:mm")
                        End If
                        panel.GetControl("_NEXT_TIME").Enabled = False
                        panel.GetControl("_VT_3M").Enabled = False
                        panel.GetControl("_VT_6M").Enabled = False
                        panel.GetControl("_VT_1Y").Enabled = False
                        panel.GetControl("_VT_2Y").Enabled = False
                        panel.GetControl("_VT_3Y").Enabled = False
                    Else
                        panel.GetControl("NEXTDATE").Enabled = True
                        panel.GetControl("_NEXT_TIME").Enabled = True
                        panel.GetControl("_VT_3M").Enabled = True
                        panel.GetControl("_VT_6M").Enabled = True
                        panel.GetControl("_VT_1Y").Enabled = True
                        panel.GetControl("_VT_2Y").Enabled = True
                        panel.GetControl("_VT_3Y").Enabled = True

                    End If

                Case "BNOChanged" ' BNO kód bevitele
                    ' The same BNO routine runs for typing and for validation; the last argument
                    ' tells it which.
                    ProcessTextBoxBNO(panel, arg.Target, False)
                Case "VerifyBNO" ' BNO kód ellenőrzése
                    ProcessTextBoxBNO(panel, arg.Target, True)
                Case "GyogyAllerg"
                    ShowGyallergPopup(panel, arg.Target)
                Case "IntKodChanged" ' Beavatkozások kódainak bevitele
                    ProcessTextBoxINT(panel, False)
                Case "VerifyIntKod" ' Beavatkozások kódainak ellenőrzése
                    ProcessTextBoxINT(panel, True)
                Case "EllTipChanged" ' Ellenőrzés típusának változása
                    Dim EllT As String = panel.GetComboValue("ELL_TIP")
                    Dim TabA As DataTable = Nothing
                    Dim SelValue As String = ""
                    Dim comboB As ComboBox = panel.GetControl("ELL_OK")

                    ' Each check type limits the ELL_OK combo to a range of codes from Lists; type
                    ' 2 preselects code 13 and type 4 code 20, the others preselect nothing, and
                    ' an unknown type leaves TabA Nothing so the combo is not touched.
                    Select Case EllT
                        Case "1"
                            TabA = NucleusApp.DBConn.RunSqlToTable("SELECT Code,Value FROM Lists WHERE Name='ELL_OK_A' AND Code BETWEEN 10 AND 12")
                        Case "2"
                            TabA = NucleusApp.DBConn.RunSqlToTable("SELECT Code,Value FROM Lists WHERE Name='ELL_OK_A' AND (Code=10 OR Code=13)")
                            SelValue = 13
                        Case "3"
                            TabA = NucleusApp.DBConn.RunSqlToTable("SELECT Code,Value FROM Lists WHERE Name='ELL_OK_A' AND (Code=10 OR Code BETWEEN 14 AND 19)")
                        Case "4"
                            TabA = NucleusApp.DBConn.RunSqlToTable("SELECT Code,Value FROM Lists WHERE Name='ELL_OK_A' AND Code=20")
                            SelValue = 20
                        Case "5"
                            TabA = NucleusApp.DBConn.RunSqlToTable("SELECT Code,Value FROM Lists WHERE Name='ELL_OK_V' AND Code Not Like 'A%'")
                        Case "6"
                            TabA = NucleusApp.DBConn.RunSqlToTable("SELECT Code,Value FROM Lists WHERE Name='ELL_OK_V' AND Code Like 'A%'")
                    End Select
                    If TabA Is Nothing Then Return
                    panel.AddComboSource(comboB, TabA, SelValue)
                Case "PulzChanged"
                    PulzusChanged(arg.Target)
                Case "VernyChanged"
                    VernyomasChanged(arg.Target)
                Case "LazChanged"
                    LazChanged(arg.Target)
                Case "IrszamChanged"
                    Dim pForm As nedForm = panel.FindForm
                    ' Postcode changes are ignored while the form is still initializing and until
                    ' exactly four characters are entered; a postcode not found in IRSZAMJEGYZEK
                    ' leaves HELYSEG unchanged.
                    If Not (pForm.IsInitialized) Then Return
                    If Len(panel.GetControlValue("IR_SZAM")) <> 4 Then Return
                    Dim nevStr As String = NucleusApp.DBConn.RunScalarQry("SELECT HELYSEG FROM IRSZAMJEGYZEK WHERE IRSZAM='" & Replace(panel.GetControlValue("IR_SZAM"), "'", "''") & "'")
                    If nevStr Is Nothing Then Return
                    panel.SetControlValue("HELYSEG", nevStr)

                Case "UjAllGyszer"
                    UjGyszer(panel, "A")
                Case "CopyRecept"
                    Dim pForm As nedForm = panel.FindForm
                    ' A NAPLOSORSZAM starting with "_" is treated as an unsaved examination sheet,
                    ' and medication changes are refused until it is saved.
                    If Mid(pForm.GetControlValue("BETEGFORGNAPLO", "NAPLOSORSZAM"), 1, 1) = "_" Then
                        MsgBox("A gyógyszerelés módosítása előtt a vizsgálati lapot el kell menteni!", vbExclamation + vbOKOnly, "Gyógyszerek felírása")
                        Return
                    End If
                    ' A missing _ALL_GYOGYSZEREK control yields Nothing through the ?. operator,
                    ' and the case then ends without a message.
                    Dim grView As nedListView = CType(panel.GetControl("_ALL_GYOGYSZEREK"), nedTableView)?.TableControl
                    If Not (grView Is Nothing) AndAlso grView.SelectedItems.Count > 0 Then
                        ' A NULL Max(Printed) means no print of the selected prescription is
                        ' recorded, so it can still be edited in place and no copy is made.
                        If IsDBNull(NucleusApp.DBConn.RunScalarQry("SELECT Max(Printed) FROM Receptek WHERE RecordID=" &
                            grView.SelectedItems(0).SubItems(0).Text)) Then
                            MsgBox("A recept még nem volt nyomtatva, így szabadon módosítható!", MsgBoxStyle.Information, "Recept másolása")
                            Return
                        End If
                        MsgBox("A recept másolat egy új recept ablakban fog megnyílni. A másolati példány adatai módosíthatóak. A régi receptet a listából törölni kell, amennyiben a jövőben nem lesz része a beteg állandó terápiájának.", MsgBoxStyle.Information, "Recept másolása")
                        ' The first sub-item of the selected row holds the prescription's record
                        ' ID, which is opened as a copy in the permanent group "A".
                        OpenRecept(panel, CLng(grView.SelectedItems(0).SubItems(0).Text), "A", True)
                        Return
                    End If
                Case "WrongRecept"
                    MarkWrongRecepts(panel)
                Case "UjAkutGyszer"
                    UjGyszer(panel, "T")
                Case "TovKuldesDblClicked" 'Tovabbkuldes kivalasztasa F2 
                    ' Each double-click case reads the record ID from the first column of the
                    ' first selected row and relies on implicit conversion of that text to a
                    ' number.
                    Dim NaploID As Long = CType(arg.Target, ListView).SelectedItems.Item(0).SubItems(0).Text
                    NucleusApp.OpenReport(NaploID, -1, False)
                Case "MegjDblClicked"
                    Dim cardID As Integer = CType(arg.Target, ListView).SelectedItems.Item(0).SubItems(0).Text
                    OpenKarton(cardID)
                Case "MhelyDblClicked"
                    Dim pForm As nedForm = panel.FindForm
                    Dim cardID As Integer = CType(arg.Target, ListView).SelectedItems.Item(0).SubItems(0).Text
                    OpenUzegysInfo(pForm, cardID)
                Case "MkorDblClicked"
                    Dim pForm As nedForm = panel.FindForm
                    Dim cardID As Integer = CType(arg.Target, ListView).SelectedItems.Item(0).SubItems(0).Text
                    OpenMkorInfo(pForm, cardID)
                Case "EESZTSend" ' eESZT receptek elküldése
                    ' Sending needs both the EESZT switch and the EESZT status check to pass; the
                    ' notice is shown before PrintRecept starts the submission.
                    If Not (EESZTFunctions.EESZTEnabled(True) AndAlso IsEESZTOK(True)) Then Return

                    NucleusApplication.ShowToast(panel, "<b>EESZT receptbeküldés elindítva...</b><br/>A receptek nyomtatása előtt várja meg amíg a beküldés befejeződik (státusz jelzés).", Nothing)
                    PrintRecept(sender, True, False)

                Case "EESZTRevk" ' Egy kiírt EESZT recept visszavonása
                    If Not (EESZTFunctions.EESZTEnabled(True) AndAlso IsEESZTOK(True)) Then Return

                    Dim pForm As nedForm = CType(panel.FindForm, nedForm)
                    Dim RevokeERcpt As New nedRecept.RevokeERcpt(pForm.RecID)
                    ' The revoke handler is attached only while the modal dialog is open and
                    ' removed before disposal; both medication lists are refreshed afterwards
                    ' whatever the dialog did.
                    AddHandler RevokeERcpt.RcptRevoking, AddressOf EEESZTRevokeERecept
                    RevokeERcpt.ShowDialog()
                    RemoveHandler RevokeERcpt.RcptRevoking, AddressOf EEESZTRevokeERecept
                    RevokeERcpt.Dispose()

                    UpdateAllGyogyszerList(pForm.Content, pForm.RecID)
                    UpdateAkutGyogyszerList(pForm.Content)

                Case "PrintRecept" ' recept(ek) nyomtatása
                    PrintRecept(sender, False, True)
                Case "PrintRptNyil"
                    Dim pform As nedForm = panel.FindForm
                    PrintReceptNyilatkozat(pform.ExtraID, pform.RecID)
                Case "PrintERcptIg"
                    Dim pForm As nedForm = panel.FindForm
                    Dim eRcptIg As New ERcptIgazolas(pForm.RecID)
                    eRcptIg.ShowDialog()
                    ' An empty ID list means nothing was chosen for printing; then the lists are
                    ' refreshed only if the dialog reports that something was already printed.
                    Dim pString As String = eRcptIg.IDsToPrint
                    If pString <> "" Then
                        Dim eReceptDoc As New eReceptIgDoc(pForm.ExtraID, OrvosAdatok, NucleusApp.AppConfig.IPrinter, pString)
                        Application.UseWaitCursor = True
                        eReceptDoc.ShowDialog()
                        eReceptDoc.Dispose()
                    Else
                        If eRcptIg.AnyPrinted Then
                            UpdateAllGyogyszerList(pForm.Content, pForm.RecID)
                            UpdateAkutGyogyszerList(pForm.Content)
                        End If
                    End If
                    eRcptIg.Dispose()

                Case "DelMunkahely" 'Munkahely törlése
                    Dim mho As nedListView = panel.GetControl("_MUNKAHELYEK", False)
                    ' Deletion needs a selected row whose first column is not empty, plus a Yes to
                    ' the confirmation.
                    If Not (mho Is Nothing) AndAlso mho.SelectedItems.Count > 0 AndAlso mho.SelectedItems(0).SubItems(0).Text <> "" Then
                        If MsgBox("Biztos, hogy törölni akarja a kiválasztott munkahely adatait?", vbYesNo, "Kérdés") = vbYes Then
                            Dim pForm As nedForm = panel.FindForm
                            Dim MunkaHelyPanel As nedFormPanel = pForm.FindPanel("MUNKAHELY_INFO")
                            pForm.HideControl("MUNKAHELY_INFO", True)
                            Dim rID As Long
                            ' The DATA record is deleted only when the row's ID parses as a Long,
                            ' but the row is removed from the list in either case; the info panel
                            ' is hidden first.
                            If Long.TryParse(mho.SelectedItems(0).SubItems(0).Text, rID) Then
                                DataModel.Data.Delete(rID)
                            End If
                            mho.Items.Remove(mho.SelectedItems(0))
                        End If
                    Else
                        MsgBox("Nincs kiválasztva munkahely!", vbExclamation + vbOKOnly, "Munkahely törlése")
                    End If
                Case "DelMunkakor" 'Munkakör törlése
                    Dim mko As nedListView = panel.GetControl("_MUNKAKOROK", False)
                    If Not (mko Is Nothing) AndAlso mko.SelectedItems.Count > 0 AndAlso mko.SelectedItems(0).SubItems(0).Text <> "" Then
                        If MsgBox("Biztos, hogy törölni akarja a kiválasztott munkakör adatait?", vbYesNo, "Kérdés") = vbYes Then
                            Dim pForm As nedForm = panel.FindForm
                            Dim MunkaKorPanel As nedFormPanel = pForm.FindPanel("MUNKAKOR_INFO")
                            pForm.HideControl("MUNKAKOR_INFO", True)
                            Dim rID As Long
                            If Long.TryParse(mko.SelectedItems(0).SubItems(0).Text, rID) Then
                                DataModel.Data.Delete(rID)
                            End If
                            mko.Items.Remove(mko.SelectedItems(0))
                        End If
                    Else
                        MsgBox("Nincs kiválasztva munkakör!", vbExclamation + vbOKOnly, "Munkakör törlése")
                    End If
                Case "DelRecept"
                    Dim recGroup As String = ""
                    Dim pForm As nedForm = panel.FindForm
                    Dim GV As nedTableView = Nothing
                    ' The _DEL_ALL_RCPT button works on the permanent list (group "A") and, like
                    ' copying, needs a saved sheet; every other source works on the acute list
                    ' (group "T") without that check.
                    If arg.Source = "_DEL_ALL_RCPT" Then
                        If Mid(pForm.GetControlValue("BETEGFORGNAPLO", "NAPLOSORSZAM"), 1, 1) = "_" Then
                            MsgBox("A gyógyszerelés módosítása előtt a vizsgálati lapot el kell menteni!", vbExclamation + vbOKOnly, "Gyógyszerek felírása")
                            Return
                        End If
                        GV = panel.GetControl("_ALL_GYOGYSZEREK")
                        recGroup = "A"
                    Else
                        GV = panel.GetControl("_AKT_GYOGYSZ")
                        recGroup = "T"
                    End If
                    If GV Is Nothing Then Return
                    ' Nothing happens when the list is missing or has no selected record;
                    ' otherwise its ID and Feliras value go to DelRecept.
                    Dim RecDatum As GyogyszerRec = GV.SelectedRecord
                    If RecDatum Is Nothing Then Return
                    DelRecept(sender, RecDatum.ID, RecDatum.Feliras.Value, recGroup)
                Case "UjMunkahely"    ' Ez csak egy ablak kipakolása...
                    Dim pForm As nedForm = panel.FindForm
                    Dim MunkaHelyPanel As nedFormPanel = pForm.FindPanel("MUNKAHELY_INFO")
                    If MunkaHelyPanel Is Nothing Then Return
                    ' The info panel is reinitialized before it is shown, so a new workplace
                    ' starts from an empty panel rather than the last one viewed.
                    MunkaHelyPanel.ReInitialize()
                    pForm.HideControl("MUNKAHELY_INFO", False)
                Case "UjMunkakor"
                    Dim pForm As nedForm = panel.FindForm
                    Dim MunkaKorPanel As nedFormPanel = pForm.FindPanel("MUNKAKOR_INFO")
                    If MunkaKorPanel Is Nothing Then Return
                    MunkaKorPanel.ReInitialize()
                    pForm.HideControl("MUNKAKOR_INFO", False)
                Case "UjAmbVizsgalat"
                    Dim pForm As nedForm = panel.FindForm
                    UjVizsgalatiLap(pForm.ExtraID)
                Case "UjAlkVizsgalat"
                    Dim pForm As nedForm = panel.FindForm
                    UjAlkalmassagiLap(pForm.ExtraID)
                Case "PrintGyogyszUt"
                    NewReport(panel, "Gyogyszereles", 1, False, Nothing)
                Case "RegiVizsglapok" ' betekintés a vizsgálati lap régi verzióiba
                    Dim pForm As nedForm = panel.FindForm
                    VizsgalatiLap.ShowHistoryPopup(pForm.ExtraID, panel, arg.Target)
            End Select

        ElseIf TypeOf sender Is RTFDocument Then
            Select Case arg.Message
                Case "SaveReportToDB"
                    ' SaveDoc always runs first; the EESZT steps that follow are skipped entirely
                    ' when EESZT is disabled.
                    Dim rForm As RTFDocument = CType(sender, RTFDocument)
                    Dim recID As Long = rForm.RecordID
                    SaveDoc(rForm)
                    If Not EESZTFunctions.EESZTEnabled(False) Then Return
                    ' For structured documents only changed ones continue, and only "rtf_LBeut" is
                    ' queued for EESZT and marked with StructuredDocCreated; other structured
                    ' names are left unmarked. Unstructured documents get a PDF instead.
                    If rForm.IsStructured Then
                        If Not CBool(rForm.HasChanged) Then Return
                        Dim RecUpdate As Boolean = True
                        Select Case rForm.DocName
                            Case "rtf_LBeut"
                                EESZTQueueBeutSend(rForm.RecordID, StructuredDocs.CreateAltLabBeu(NucleusApp, rForm.RecordID, Nothing), False)
                            Case Else
                                RecUpdate = False
                        End Select
                        If RecUpdate Then
                            rForm.StructuredDocCreated()
                        End If
                    Else
                        rForm.CreatePDF(True)
                    End If
                Case "SaveReportCopyToDB"
                    SaveReportCopy(sender)
                Case "SaveReport", "SaveReportCopy"
                    ' Dokumentum mentése
                    Dim rForm As RTFDocument = CType(sender, RTFDocument)
                    Dim doctypes As New List(Of String) From {"Alkalmassági", "Egyéb dokumentum"}
                    ' Only "SaveReport" deletes the earlier archived record, and it does so only
                    ' after the new file has been archived. "SaveReportCopy" keeps the old record
                    ' next to the new one.
                    Dim oldRecordID As Long = rForm.RecordID
                    ' The "rtfAlk" document is archived as a fitness opinion with a fixed title;
                    ' all others go in as "Egyéb dokumentum" under the form's own title.
                    If rForm.DocName = "rtfAlk" Then
                        rForm.SetDocProperties(doctypes, "Alkalmassági", "Alkalmassági vélemény")
                    Else
                        rForm.SetDocProperties(doctypes, "Egyéb dokumentum", rForm.Title)
                    End If
                    ' arg.Source is the file path handed to the archive with today's date; a
                    ' RecordID above 0 means the archive accepted it.
                    rForm.RecordID = NucleusApp.AddFileToArchive(rForm.RootID, rForm.ParentID, arg.Source, rForm.DocumentType, rForm.DocumentTitle, Today.ToString("yyyy.MM.dd"), 0)

                    If (rForm.RecordID > 0) Then
                        If arg.Message = "SaveReport" AndAlso oldRecordID > 0 Then NucleusApp.DokDelete(Nothing, oldRecordID)
                        ' The file at arg.Source is deleted only after a successful archive; on
                        ' failure it stays on disk and RecordID is reset to 0.
                        File.Delete(arg.Source)
                        NucleusApplication.ShowInfo("A dokumentum elmentésre került.", CType(sender, Form))
                    Else
                        rForm.RecordID = 0
                    End If
            End Select

        ElseIf TypeOf sender Is nedReportForm Then
            Select Case arg.Message
                Case "ReportOptionChanged"    ' A nyomtatványon lekérdezési opció változás történt
                    ' The option source decides which validity date is recalculated from the
                    ' combo's current text: EUCSOP the licence date, ALKCSOP the other one.
                    If arg.Source = "EUCSOP" Then NucleusApplication.SetJogsiErvDate(CType(sender, nedReportForm), TryCast(arg.Target, ComboBox).Text)
                    If arg.Source = "ALKCSOP" Then NucleusApplication.SetLofvErvDate(CType(sender, nedReportForm), TryCast(arg.Target, ComboBox).Text)
                Case "SaveReport"
                    ' Nyomtatvány mentése
                    SaveReport(sender)
                Case "SaveReportCopy"
                    ' Nyomtatvány másolat mentése
                    SaveReportCopy(sender)
                Case "F1Pressed"    ' F1 lista lekérdezése
                    F1Lists(arg.Target, sender, arg)
                Case "F2Pressed"
                    ReportF2(arg.Target)
            End Select

        ElseIf TypeOf sender Is nedListView Then
            Select Case arg.Message
                Case "DeleteTovKuld"    ' tovabbkuldesi lista rekordjanak torlese
                    ' sender is late-bound here, so FindForm and AssignedCtl are resolved at run
                    ' time on the list view.
                    Dim pForm As nedForm = sender.FindForm
                    Dim KartonState As Integer = CInt(NucleusApp.DBConn.RunScalarQry("SELECT Status FROM Kartonok WHERE RecordID=" & pForm.RecID))
                    ' And -1 keeps every bit, so any nonzero Kartonok status blocks deletion of
                    ' the referral entry.
                    If (KartonState And -1) <> 0 Then
                        MsgBox("A beutaló már lejelentésre került, így nem törölhető!", vbExclamation + vbOKOnly, "Beutaló törlése")
                        Return
                    End If
                    DeleteTovKuldes(sender)
                Case "BNOListChanged"
                    NucleusApp.ProcessListViewBNO(sender, Nothing)
                Case "SzuresListChanged"
                    ProcessListViewSzuresek(sender)
                Case "OENOListChanged"
                    NucleusApp.ProcessListViewOENO(sender, e)
                Case "TelephListChanged"
                    ProcessListViewCimek(sender)
                Case "AUDListChanged"
                    ' The audiogram tied to the list view redraws itself from the list's current
                    ' rows.
                    Dim aud As Audiogramm = sender.AssignedCtl
                    aud.UpdateGraph(sender)
            End Select

        ElseIf TypeOf sender Is nedForm Then
            Dim pForm As nedForm = CType(sender, nedForm)
            Select Case arg.Message
                Case "UjReport"
                    ' arg.Source names the report and arg.Key holds its integer argument,
                    ' converted with CInt.
                    NewReport(pForm, arg.Source, CInt(arg.Key), True, Nothing)
            End Select
        End If
    End Sub
#End Region


End Class
