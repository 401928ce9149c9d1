' Starts a new examination sheet for a patient, copies and saves reports and RTF documents, fills
' a form from archived records, and backdates examination log entries, all inside the NucleusGP
' partial class. UjVizsgalatiLap first checks for a sheet already opened today and loads the
' patient's register row. It may switch to another patient ID found through the 11-digit TAJ form,
' then launches the configured form and fills its panels in a fixed order. SaveReportCopy sets
' ParentID to NewParentID and zeroes RecordID, then passes the object to SaveReport or SaveDoc.
' Those two fill in a default type and title, save, and refresh the referral list of any open
' examination sheet.
Option Strict Off
Option Explicit On

Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.Common.DataModel.Kartonok

Partial Public Class NucleusGP

#Region "Declarations"

#End Region

#Region "Private functions"

    ''' <summary>
    ''' Does nothing unless CheckVLAPPermissions passes. ID can be replaced when the all-zero TAJ
    ''' maps to another registered person, so every later step uses the resolved ID.
    ''' </summary>
    Friend Sub UjVizsgalatiLap(ByVal ID As Long)
        If CheckVLAPPermissions() Then
            ' Max returns DBNull when the patient has no examination sheet dated today (the date
            ' is compared as an eight-digit yyyyMMdd text), so the prompt below appears only when
            ' one exists.
            Dim checkvis As Object = NucleusApp.DBConn.RunScalarQry(String.Format("SELECT Max(RecordID) FROM Kartonok WHERE Type='Vizsgalatilap' AND DateOpen='{0:yyyyMMdd}' AND ROOT={1}", Today, ID))
            If Not (IsDBNull(checkvis)) Then
                ' Yes opens the latest sheet from today and stops, Cancel stops, and No falls
                ' through to create a new sheet. Yes is the default button.
                Select Case MsgBox("Ennek a betegnek ma már lett vizsgálati lap nyitva." & vbCrLf & "Megnyitja a beteg mai utolsó vizsgálati lapját, vagy új vizsgálati lapot kezd?" & vbCrLf & "(Igen: a mai utolsó karton megnyitása, Nem: új vizsgálati lap kezdése)",
                                   MsgBoxStyle.YesNoCancel + MsgBoxStyle.DefaultButton1, "Új vizsgálat")
                    Case MsgBoxResult.Yes
                        OpenKarton(checkvis)
                        Exit Sub
                    Case MsgBoxResult.Cancel
                        Exit Sub
                End Select
            End If
            ' Later code reads the register row by position: 0 is the register number (also
            ' compared with "Ambuláns"), 1 is an XML string, 2 may be DBNull, 3 becomes tipus and
            ' 4 is compared with the user's practice.
            Dim reg() As Object = Person.GetRegiszter(ID)
            If reg Is Nothing Then
                NucleusApplication.ShowWarrning("Új vizsgálat", "A beteg adatai nem tölthetők be, az új vizsgálat indítása nem lehetséges!", Nothing)
                Exit Sub
            End If
            Dim tipus As String = CStr(reg(3))
            Dim vl As New VizsgalatiLap(0, ID)
            Dim adoszam As String
            ' With an all-zero TAJ and either a non-null reg(2) or an "Ambuláns" register, the
            ' 11-digit TAJ form is looked up as another person's identifier. If found, the
            ' register row, tipus and the sheet object are all rebuilt for that ID.
            If vl.PersonalData.TAJ = "000000000" AndAlso
                (Not IsDBNull(reg(2)) OrElse reg(0).ToString() = "Ambuláns") Then
                ' Ha EU-s az új regisztráció, akkora kártyaazonosító lehet a TAJ, itt használjuk bele
                ' Következtetni kell arra is, hogy lehet, hogy magyar TAJ-on van már rögzítve a beteg? Nem feltétlenül
                adoszam = Base.TAJ.ToTaj11(vl.PersonalData.TAJ)
                ' A result of zero or less means no such person, so the original ID and data stay
                ' in use.
                Dim newid As Long = Person.GetID(adoszam)
                If newid > 0 Then
                    ID = newid
                    reg = Person.GetRegiszter(ID)
                    If reg Is Nothing Then
                        NucleusApplication.ShowWarrning("Új vizsgálat", "A beteg adatai nem tölthetők be, az új vizsgálat indítása nem lehetséges!", Nothing)
                        Exit Sub
                    End If
                    tipus = CStr(reg(3))
                    vl = New VizsgalatiLap(0, ID)
                End If
            End If
            ' This runs after any ID switch, so the death flag is read from the register row of
            ' the patient the sheet will really belong to.
            If Not IsDBNull(reg(2)) AndAlso XmlFunctions.GetXMLAttribute(CStr(reg(1)), "_KIJELENT_JC") = "3" Then
                ' Ha a beteg halott, nem lehet új vizsgálatot kezdeni rá
                MsgBox("A megnyitott beteg elhunytként szerepel az adatbázisban. Új vizsgálatot nem lehet elkezdeni!", MsgBoxStyle.Exclamation, "Elhunyt beteg")
                Exit Sub
            End If
            ' A configured version of zero means no form resource exists, and the method then ends
            ' without any message.
            Dim cp As New NucleusApplication.ConfigPar("VizsgalatiLap")
            If cp.Version > 0 Then
                Dim vfrm As nedForm = NucleusApp.LaunchForm(cp.Resource, cp.Version, ID, 0, False)
                If Not vfrm Is Nothing Then
                    vfrm.Content = vl
                    ' All remaining setup hangs on the BETEGFORGNAPLO panel. If the form has no
                    ' such panel, the launched form receives no further data.
                    Dim tpanel As nedFormPanel = vfrm.FindPanel("BETEGFORGNAPLO")
                    If Not tpanel Is Nothing Then
                        vl.EllInfoPanel = tpanel
                        ' The header shows a masked placeholder for an all-zero TAJ. This value of
                        ' adoszam also decides later whether the TAJ-or-EU-card question is asked.
                        If vl.PersonalData.TAJ = "000000000" Then
                            adoszam = "*** *** ***"
                        Else
                            adoszam = Base.TAJ.ToTaj11(vl.PersonalData.TAJ)
                        End If

                        ' Itt kezdődik a táppénzes megnyitása
                        Dim parentid As Long = CLng(If(NucleusApp.DBConn.RunScalarQry(String.Format("SELECT ExtraID FROM Kartonok WHERE Type like 'TáppénzesLap%' AND DateClose is null AND (ROOT={0} OR ExtraID={1})", ID, ID)), -1))
                        tpanel.HideControl("_TAJELL", True)
                        tpanel.HideControl("_EKAT", True)
                        If parentid > -1 Then
                            ' When the open sheet's ExtraID matches the form's own ExtraID, the
                            ' label gets the guardian text. In either case a found sheet makes the
                            ' label visible.
                            If parentid = vfrm.ExtraID Then
                                vfrm.SetControlValue("GOMBOK", "_TAPPENZLABEL", "A beteg gondviselője táppénzen van!")
                            End If
                            vfrm.HideControl("_TAPPENZLABEL", False)
                        End If
                        ' Itt fejeződik be a táppénzes megnyitása
                        tpanel.SetControlValue("REGISZTERSZAM", reg(0))
                        Dim hdrpanel As nedFormPanel = vfrm.FindPanel("VLapHDR")
                        ' SetHeader fills the header panel and returns the text used as the window
                        ' title below.
                        Dim title As String = vl.SetHeader(ID, CStr(reg(0)), reg(3), Nothing, hdrpanel)
                        UpdateIndicatorColors(vfrm, vl.PersonalData.TAJ)
                        vfrm.SetToolTip(hdrpanel?.GetControl("_BETEG_ADATAI", False), vl.PersonalData.ContactsCard)

                        ' IIf evaluates both branches. A level-3 user stamps the represented
                        ' doctor's code, and anyone else stamps their own seal number.
                        tpanel.SetControlValue("ORVKOD", IIf(NucleusApp.LoggedInUser.UserLevel = 3, NucleusApp.LoggedInUser.RepresentedOrvos, NucleusApp.LoggedInUser.OrvosInfo.PecsetSzam))
                        tpanel.HideControl("S_KOD", True)
                        ' The control is hidden under its old name before renaming, because
                        ' HideControl finds it by name.
                        tpanel.RenameControl("S_KOD", "_S_KOD")
                        vfrm.Text = title

                        ' tpanel is reused for each panel in turn. Init must run before
                        ' GyAllergiak is read and before the medication and referral lists load.
                        tpanel = vfrm.FindPanel("GYOGYSZERELES")
                        vl.Init(vfrm)
                        If vl.GyAllergiak <> "" Then tpanel.HideControl("_GYOGYSZALLERG", False)
                        vl.LoadAllGyogyszerLista(tpanel.GetControl("_ALL_GYOGYSZEREK", False), 0)
                        vl.LoadAkutGyogyszerLista(tpanel.GetControl("_AKT_GYOGYSZ", False))
                        vl.LoadTovkuldLista(vfrm.FindPanel("TOVABBKULDESEK").GetControl("_TOVABBKULDESEK", False))

                        tpanel = vfrm.FindPanel("DOKUMENTUMOK")
                        vl.LoadDokumentumok(tpanel.GetControl("_DOKUMENTUMOK", False), "A vizs")

                        LoadOltasList(vfrm.Content, vfrm.FindPanel("OLTASOK"))

                        ' Napló adatok betöltése
                        vfrm.Initialized()
                        tpanel = vfrm.FindPanel("BETEGFORGNAPLO")
                        ' PrevELLHELY carries the last chosen care site into the new sheet. The
                        ' value "1" leaves the combo at its default.
                        If PrevELLHELY <> "1" Then
                            tpanel.SetComboValue("ELL_HELY", PrevELLHELY)
                        End If

                        ' Megpróbáljuk tisztázni, hogy EU-s, vagy magyar ellátásba megy be a beteg
                        If vl.PersonalData.IDTipus = "8" AndAlso adoszam <> "*** *** ***" Then
                            vfrm.Refresh()
                            Dim VlasztasDlg As New ValasztasDlg
                            Dim answ As Integer = VlasztasDlg.ShowDialog("A betegnek van magyar TAJ és EU kártya is rögzíve." & vbCrLf &
                                                                       "Melyik biztosítás terhére kívánja elvégezni el az ellátást?",
                                                                       NucleusApp.GUI.DPIScale, "Magyar TAJ", "EU kártya")
                            If answ = 2 Then tipus = "Ambuláns"
                            VlasztasDlg.Dispose()
                        End If
                        ' For EU-card patients the territory category is fixed to "0E" and the
                        ' care reason to "7", and both combos are locked. Otherwise an all-zero
                        ' TAJ, formatted as "000 000 000", sets the territory category to "04".
                        If tipus = "Ambuláns" Then
                            If vl.PersonalData.IDTipus = "8" Then
                                adoszam = "EU Card"
                                tpanel.SetComboValue("TERKAT", "0E")
                                tpanel.GetControl("TERKAT", False).Enabled = False
                                tpanel.SetComboValue("ELL_OK", "7")
                                tpanel.GetControl("ELL_OK", False).Enabled = False
                                If vl.PersonalData.EBiztExpired Then
                                    MsgBox("Az EU kártyás beteg kártyájának érvényessége lejárt. Kérjük a lejárati időt mindenképpen frissítse még a havi jelentések elküldése előtt!", MsgBoxStyle.OkOnly, "Figyelmeztetés")
                                End If
                            Else
                                adoszam = Base.TAJ.ToTaj11(vl.PersonalData.TAJ)
                                If adoszam = "000 000 000" Then tpanel.SetComboValue("TERKAT", "04")
                            End If
                        ElseIf IsDBNull(reg(2)) AndAlso
                            NucleusApp.LoggedInUser.Praxis = CInt(reg(4)) Then
                            ' Üzemen belüli kezelésre is ki kell szedni a Dispanzer üzemből való ellátási módot
                            CType(tpanel.GetControl("ELL_OK", False), ComboBox).Items.RemoveAt(7)
                        End If
                        ' adoszam ends up as the masked placeholder, "EU Card", or the formatted
                        ' TAJ, and that text goes into the header.
                        hdrpanel?.SetControlValue("_TAJ", adoszam)
                        vfrm.Refresh()

                        ' Launch EESZT hozzáférési jog ellenőrzés, ha autom fut
                        If IsEESZTOKSilent(True) AndAlso EESZT.AutoCheckeHR Then
                            EESZTStarteHRCheck(hdrpanel?.GetControl("_eHR", False), ID, Today.AddDays(-30))
                        End If

                        ' A positive CoVid case ID means the patient is registered as active, so a
                        ' warning is shown over the new form.
                        If NucleusApp.GetLastCoVidCase(ID) > 0 Then
                            NucleusApplication.ShowWarrning("A beteg aktív CoVid betegként van nyilvántarva",
                                         "A beteg állapotában történt esetleges változást a ""CoVid (gyanú)"" gomb használatával mindíg frissíte!", vfrm)
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Expects either an nedReportForm or an RTFDocument. Name, version and NewParentID are read
    ''' from whichever type was passed.
    ''' </summary>
    Private Sub SaveReportCopy(ByVal ReportForm As Object)
        Dim rname As String
        Dim rver As String
        Dim newparent As Long
        If TypeOf ReportForm Is nedReportForm Then
            Dim repform As nedReportForm = ReportForm
            rname = repform.ReportName
            rver = repform.ReportVersion.ToString
            newparent = repform.NewParentID
        Else
            Dim repform As RTFDocument = ReportForm
            rname = repform.DocName
            rver = repform.DocVersion.ToString
            newparent = repform.NewParentID
        End If
        ' The status is looked up under the nedReport resource type for both kinds of document.
        ' Single quotes in the name are doubled for the SQL literal.
        Dim chk = NucleusApp.DBConn.RunScalarQry("SELECT Status FROM Resources WHERE ResourceType='nedReport' AND ResourceName='" & Replace(rname, "'", "''") & "' AND Version=" & rver)
        If Not chk Is Nothing Then
            ' Status 1 marks a document that may be copied only onto an examination sheet, so with
            ' no new parent (NewParentID 0) the copy is refused.
            If DirectCast(chk, Integer) = 1 AndAlso newparent = 0 Then
                MsgBox("Ilyen típusú dokumentumot csak vizsgálati lapon másolhat!", MsgBoxStyle.Exclamation, "Dokumentum másolat készítése")
                Exit Sub
            End If
        End If
        ' After confirmation, ParentID takes NewParentID and RecordID is zeroed before the save
        ' call. An RTF document is made editable first.
        If MsgBox("Biztos, hogy létre akarja hozni ennek a dokumentumnak a másolatát?", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
            If TypeOf ReportForm Is nedReportForm Then
                Dim repform As nedReportForm = ReportForm
                repform.ParentID = repform.NewParentID
                repform.RecordID = 0
                SaveReport(repform)
            Else
                Dim repform As RTFDocument = ReportForm
                repform.SetReadonly(False)
                repform.ParentID = repform.NewParentID
                repform.RecordID = 0
                SaveDoc(repform)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Nothing is saved when the supporting panel fails CheckPanel. An empty panel name skips
    ''' validation.
    ''' </summary>
    Private Sub SaveReport(ByVal ReportForm As nedReportForm)
        Dim supportpanel As String = ReportForm.GetPanelName()
        Dim panelistcompleated As Boolean = True
        If supportpanel <> "" Then
            panelistcompleated = ReportForm.CheckPanel()
        End If
        If Not panelistcompleated Then
            MsgBox("A dokumentumhoz nincs minden kötelező adat megadva ezért nem lehet elmenteni" & vbCrLf &
                       "Pótolja a hiányzó adatokat, és próbálja újra!", MsgBoxStyle.Exclamation, "Hiányos kitöltés")
        Else
            ' Referral panels get their defaults first: type "Beutaló" and a title looked up from
            ' INTEZMENYEK by KGY_KOD. The generic defaults below only fill what is still empty.
            If ReportForm.GetPanelName().StartsWith("Tovabbkuld") Then
                If ReportForm.DocumentType = "" Then
                    ReportForm.DocumentType = "Beutaló"
                End If
                If ReportForm.DocumentTitle = "" Then
                    ReportForm.DocumentTitle = NucleusApp.DBConn.RunScalarQry("SELECT KGY_NEV FROM INTEZMENYEK WHERE KGY_KOD='" & Replace(ReportForm.GetReportPanel().GetControlValue("KGY_KOD"), "'", "''") & "'")
                End If
            End If
            If ReportForm.DocumentType = "" Then
                ReportForm.DocumentType = "Egyéb dokumentum"
            End If
            If ReportForm.DocumentTitle = "" Then
                ReportForm.DocumentTitle = ReportForm.Title
            End If
            ' After a successful save of a referral, the open examination sheet with the same
            ' ParentID reloads its referral list. The referral's BNO code is added to its
            ' diagnoses when AutAddBno is set.
            If NucleusApp.SaveReportToDB(ReportForm, Nothing, Nothing) Then
                If ReportForm.GetPanelName().StartsWith("Tovabbkuld") Then
                    Dim panelform As nedForm = NucleusApp.FormMgr.FindForm(FormManager.FormTypes.VizsgalatiLap, ReportForm.ParentID)
                    If Not panelform Is Nothing Then
                        If NucleusApp.GlobalOptions.AutAddBno Then
                            NucleusApplication.AddBNOToDiagList(panelform, ReportForm.GetReportPanel().GetControlValue("BNO"), Nothing)
                        End If
                        CType(panelform.Content, VizsgalatiLap).LoadTovkuldLista(Nothing)
                    End If
                End If
                '10472
                If ReportForm.ReportName = "JogsiAlkVel" Then
                    Dim d As Date
                    ' Runs only when the KOV_VIZSG element parses as a date. That date becomes the
                    ' licence record's key, its ERV_IDO value and the calendar event date.
                    If Date.TryParse(ReportForm.GetReportElement("KOV_VIZSG").Text, d) Then
                        Dim dt As DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM Data WHERE RecordType='Jogositv' AND Root=" & ReportForm.RootID.ToString)
                        ' The code treats Nothing as "no licence record yet". It then inserts one
                        ' from a template whose last attribute is ERV_IDO and reads it back by the
                        ' new ID.
                        If dt Is Nothing Then
                            Dim newid As Long = NucleusApp.DBConn.RunSqlAddRecord("Jogositv", 1, d.ToString("yyyy.MM.dd"), ReportForm.RootID, 0, "<?xml version=""1.0"" encoding=""utf-8""?><Record JOGSSZAM=""" & ReportForm.GetReportElement("VEZENG").Text & """ A1=""False"" A=""False"" B=""False"" C1=""False"" C=""False"" D1=""False"" D=""False"" BE=""False"" C1E=""False"" CE=""False"" D1E=""False"" DE=""False"" PAV="""" EU_CSOP="""" ERV_IDO="""" />")
                            dt = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM Data WHERE ID=" & newid)
                        End If
                        Dim x As String = dt.Rows(0)("XML")
                        ' The XML is cut at ERV_IDO= and rebuilt with the new value and the
                        ' closing tag. For example, ...ERV_IDO="" /> becomes
                        ' ...ERV_IDO="yyyy.MM.dd" />. This relies on ERV_IDO being the last
                        ' attribute.
                        Dim datumpoz As Integer = x.IndexOf("ERV_IDO=")
                        If datumpoz > 0 Then
                            x = x.Substring(0, datumpoz) & "ERV_IDO=""" & d.ToString("yyyy.MM.dd") & """ />"
                            NucleusApp.DBConn.RunSqlUpdtRecord(CLng(dt.Rows(0)("ID")), CStr(dt.Rows(0)("RecordType")), CInt(dt.Rows(0)("Version")), d.ToString("yyyy.MM.dd"), ReportForm.RootID, CLng(dt.Rows(0)("Parent")), x)
                            ' The event text is the patient's SzemAdatok RecordKey followed by ",
                            ' Jogosítvány lejár.", with category "J", for the same root on both ID
                            ' arguments.
                            PraxisCalendar.AddOrUpdateCalendarEvent(d, DirectCast(NucleusApp.DBConn.RunScalarQry(String.Format("SELECT RecordKey From Data WHERE RecordType='SzemAdatok' AND Root={0}", ReportForm.RootID)), String) & ", Jogosítvány lejár.", "J", ReportForm.RootID, ReportForm.RootID, 0, True, True)
                        End If
                        dt.Clear()
                        dt.Dispose()
                    End If
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Follows the same steps as SaveReport for RTF documents. It returns False only when
    ''' validation fails, so a True result does not report whether SaveRTFDocToDB succeeded.
    ''' </summary>
    Private Function SaveDoc(ByVal doc As RTFDocument) As Boolean
        Dim supportpanel As String = doc.GetPanelName()
        Dim panelistcompleated As Boolean = True
        If supportpanel <> "" Then
            panelistcompleated = doc.CheckPanel()
        End If
        If Not panelistcompleated Then
            MsgBox("A dokumentumhoz nincs minden kötelező adat megadva ezért nem lehet elmenteni" & vbCrLf &
                       "Pótolja a hiányzó adatokat, és próbálja újra!", MsgBoxStyle.Exclamation, "Hiányos kitöltés")
            Return False
        End If
        If doc.GetPanelName().StartsWith("Tovabbkuld") Then
            If doc.DocumentType = "" Then
                doc.DocumentType = "Beutaló"
            End If
            ' The generic title "Orvosi beutaló" is also replaced by the institution name, unlike
            ' in SaveReport.
            If doc.DocumentTitle = "" OrElse doc.DocumentTitle = "Orvosi beutaló" Then
                doc.DocumentTitle = NucleusApp.DBConn.RunScalarQry("SELECT KGY_NEV FROM INTEZMENYEK WHERE KGY_KOD='" & Replace(doc.GetReportPanel().GetControlValue("KGY_KOD"), "'", "''") & "'")
            End If
        End If
        If doc.DocumentType = "" Then
            doc.DocumentType = "Egyéb dokumentum"
        End If
        If doc.DocumentTitle = "" Then
            doc.DocumentTitle = doc.Title
        End If
        If NucleusApp.SaveRTFDocToDB(doc, Nothing) Then
            If doc.GetPanelName().StartsWith("Tovabbkuld") Then
                Dim panelform As nedForm = NucleusApp.FormMgr.FindForm(FormManager.FormTypes.VizsgalatiLap, doc.ParentID)
                If Not panelform Is Nothing Then
                    If NucleusApp.GlobalOptions.AutAddBno Then
                        NucleusApplication.AddBNOToDiagList(panelform, doc.GetReportPanel().GetControlValue("BNO"), Nothing)
                    End If
                    CType(panelform.Content, VizsgalatiLap).LoadTovkuldLista(Nothing)
                End If
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' The root is read from ArchiveData, and a zero root means the record is its own root.
    ''' </summary>
    Private Sub PopulateArchiveForm(ByVal Form As nedForm, ByVal RecordID As Long, ByVal TitleRecKey As String)
        Dim dt As DataTable = Nothing
        Dim r As DataRow
        Dim val As String
        Dim pnl As nedFormPanel
        Dim rootid As Long = CLng(NucleusApp.DBConn.RunScalarQry("SELECT Root FROM ArchiveData WHERE ID=" & RecordID))

        If rootid = 0 Then rootid = RecordID
        Form.RecID = RecordID
        ' The root panel reads the live Data row, TORZSKARTON reads the archived record itself,
        ' and every other panel reads the archived child matching its type and version. A
        ' non-empty Param also filters on RecordKey.
        For Each pnl In Form.Panels
            If pnl.Name = Form.RootPanel Then
                dt = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM Data WHERE ID=" & rootid)
            Else
                If pnl.Name = "TORZSKARTON" Then
                    dt = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM ArchiveData WHERE ID=" & RecordID)
                Else
                    If pnl.Param <> "" Then
                        dt = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM ArchiveData WHERE Parent=" & RecordID & " and RecordType='" & Replace(pnl.RecordType, "'", "''") & "' and Version=" & pnl.RecordVersion & " and Recordkey='" & Replace(pnl.Param, "'", "''") & "'")
                    Else
                        dt = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM ArchiveData WHERE Parent=" & RecordID & " and RecordType='" & Replace(pnl.RecordType, "'", "''") & "' and Version=" & pnl.RecordVersion)
                    End If
                End If
            End If
            ' Only the first returned row fills a panel. A panel whose query returns Nothing is
            ' left untouched.
            If Not dt Is Nothing Then
                r = dt.Rows(0)
                ' When the row's RecordType equals TitleRecKey, that row's RecordKey becomes the
                ' window title.
                If Not TitleRecKey Is Nothing AndAlso TitleRecKey = DirectCast(r("RecordType"), String) Then
                    Form.Text = CStr(r("RecordKey"))
                    Form.Refresh()
                End If
                ' An empty XML column means the content is stored in LargeXML instead.
                If String.IsNullOrEmpty(CStr(r("XML"))) Then
                    val = CStr(r("LargeXML"))
                Else
                    val = CStr(r("XML"))
                End If
                pnl.PopulatePanel(CStr(r("RecordType")), CInt(r("Version")), CLng(r("ID")), CStr(r("RecordKey")),
                                     CLng(r("Root")), CLng(r("Parent")), val)
                r = Nothing
                dt.Clear()
                dt.Dispose()
            End If
        Next
        ' Initialized is called once, after every panel has been populated.
        Form.Initialized()
        If Not dt Is Nothing Then
            dt.Clear()
            dt.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Works only on a panel that has not been saved yet (RecordID 0). ExactTime selects the
    ''' VisszBetegNaplo2 dialog layout instead of VisszBetegNaplo.
    ''' </summary>
    Private Sub VisszaMenolegesVizsgalat(ByVal oPanel As nedFormPanel, ByVal ExactTime As Boolean)
        Dim vfrm As nedForm = oPanel.FindForm()
        If oPanel.RecordID <> 0 Then
            Exit Sub
        End If
        Dim dlg As PanelDialog
        If ExactTime Then
            dlg = New PanelDialog("Naplóadatok visszamenőleges rögzítése", "VisszBetegNaplo2", 0, AddressOf CallBack, True, NucleusApp.GUI.KartScale, NucleusApp.GUI.DPIScale)
        Else
            dlg = New PanelDialog("Naplóadatok visszamenőleges rögzítése", "VisszBetegNaplo", 0, AddressOf CallBack, True, NucleusApp.GUI.KartScale, NucleusApp.GUI.DPIScale)
        End If
        If dlg.ShowDialog() = DialogResult.OK Then
            Dim panel As nedFormPanel = dlg.GetDialogPanel()
            Dim versszam As String = Nothing
            Dim datum As String = panel.GetControlValue("DATUM")
            Dim idopont As String = panel.GetControlValue("IDOPONT")
            ' An empty time defaults to 08:00, and spaces become zeros, so " 9:15" becomes
            ' "09:15".
            If idopont = "" Then
                idopont = "08:00"
            Else
                idopont = idopont.Replace(" ", "0")
            End If
            ' Short times are padded on the right, so "09:3" becomes "09:30".
            If idopont.Length < 4 Then idopont = idopont & "00"
            If idopont.Length < 5 Then idopont = idopont & "0"
            Dim TimpToSave As Date
            ' The form is saved only when date and time parse and GenerateSerieNums succeeds and
            ' returns a version number. The date is passed with its dots removed.
            If Date.TryParse(datum & " " & idopont, TimpToSave) Then
                If NucleusApp.GenerateSerieNums(oPanel, TimpToSave, versszam, False) AndAlso Not versszam Is Nothing Then
                    SaveForm(vfrm, datum.Replace(".", ""), idopont, True)
                End If
            End If
        End If
        ' The dialog is disposed whether or not the user confirmed or the save ran.
        dlg.Dispose()
    End Sub

#End Region

End Class
