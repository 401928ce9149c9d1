' Part of the NucleusMD form logic that saves report documents, loads archived records into form
' panels, pulls radiology reports from eRad into an examination form, and assigns serial or
' journal numbers to new records before saving. SaveReport checks the panel, fills default
' document type and title, and saves through NucleusApp.SaveReportToDB. For one report type it
' also rewrites an expiry attribute in a related XML record and updates a calendar event. The two
' eRad methods each fill the same form fields (LELET, ORVOSIVELEMENY, VIZSGDAT, VIZSGTIME) from a
' different client. GenerateSerieNums and VisszaMenolegesVizsgalat give unsaved panels (RecordID
' 0) a number from the sequence helpers before the record is stored.
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports System.Xml
Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.CommonSearchForm
Imports telroZo.Nucleus.Common.ExternalConnections
Imports telroZo.Nucleus.EESZT
Imports telroZo.Nucleus.nedRecept
Imports telroZo.Nucleus.PhoneNumberFormatter

Partial Public Class NucleusMD
    ''' <summary>
    ''' Stops without saving when a named panel fails CheckPanel. After a successful save it
    ''' refreshes the document list of the patient form whose ID matches ReportForm.ParentID.
    ''' </summary>
    Private Sub SaveReport(ReportForm As nedReportForm)
        If ReportForm.GetPanelName() <> "" Then
            If Not ReportForm.CheckPanel() Then
                MsgBox("A dokumentumhoz nincs minden kötelező adat megadva ezért nem lehet elmenteni" & Chr(13) & Chr(10) & "Pótolja a hiányzó adatokat, és próbálja újra!", MsgBoxStyle.Exclamation, "Hiányos kitöltés")
                Exit Sub
            End If
        End If
        Dim ParentForm As nedForm = NucleusApp.FormMgr.FindForm(Common.FormManager.FormTypes.Betegadat, ReportForm.ParentID)

        ' For panels whose name starts with "Tovabbkuld", the type defaults to "Beutaló" and the
        ' title to the institution name looked up by the panel's KGY_KOD value. Single quotes are
        ' doubled so the code can sit inside the SQL literal.
        If ReportForm.GetPanelName.StartsWith("Tovabbkuld") Then
            If ReportForm.DocumentType = "" Then ReportForm.DocumentType = "Beutaló"
            If ReportForm.DocumentTitle = "" Then ReportForm.DocumentTitle = NucleusApp.DBConn.RunScalarQry("SELECT KGY_NEV FROM INTEZMENYEK WHERE KGY_KOD='" & Replace(ReportForm.GetReportPanel.GetControlValue("KGY_KOD"), "'", "''") & "'")
        End If

        ' These general fallbacks run after the Tovabbkuld defaults, so they only fill what is
        ' still empty.
        If ReportForm.DocumentType = "" Then ReportForm.DocumentType = "Egyéb dokumentum"
        If ReportForm.DocumentTitle = "" Then ReportForm.DocumentTitle = ReportForm.Title
        ' When the save fails, the method returns here, so neither the licence update nor the
        ' document list refresh happens.
        If Not NucleusApp.SaveReportToDB(ReportForm, Nothing, Nothing) Then
            Exit Sub
        End If


        'Saját okmányok rögzítése

        If ReportForm.ReportName = "JogsiAlkVel" Then
            ' The licence record is only touched when the next-exam field parses as a date.
            If IsDate(ReportForm.GetReportElement("KOV_VIZSG").Text) Then
                Dim dt As DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM Data WHERE RecordType='Jogositv' AND Root=" & ReportForm.RootID)
                If Not dt Is Nothing Then
                    Dim xmls As String
                    ' An empty XML column means the content is held in LargeXML instead.
                    ' PopulateArchiveForm reads it the same way.
                    If dt.Rows(0).Item("XML") = "" Then
                        xmls = dt.Rows(0).Item("LargeXML")
                    Else
                        xmls = dt.Rows(0).Item("XML")
                    End If
                    ' The test needs ERV_IDO= at an index above 0. Everything from that point on
                    ' is cut off and replaced with the new attribute and a closing tag. For
                    ' example, <R A="1" ERV_IDO="old" X="y" /> becomes <R A="1" ERV_IDO="new" />,
                    ' so attributes after ERV_IDO are not kept.
                    Dim pos As Integer = xmls.IndexOf("ERV_IDO=")
                    If pos > 0 Then
                        Dim newdate As String = ReportForm.GetReportElement("KOV_VIZSG").Text
                        Dim _rootid As Long = dt.Rows(0).Item("Root")
                        xmls = xmls.Substring(0, pos) & "ERV_IDO=" & Chr(34) & newdate & Chr(34) & " />"
                        ' The new date is written both as the record key and inside the XML, while
                        ' ID, type, version, root and parent keep their stored values.
                        NucleusApp.DBConn.RunSqlUpdtRecord(dt.Rows(0).Item("ID"), dt.Rows(0).Item("RecordType"), dt.Rows(0).Item("Version"), newdate, _rootid, dt.Rows(0).Item("Parent"), xmls)
                        ' The event text is the patient's SzemAdatok record key followed by ",
                        ' Jogosítvány lejár.", with the root ID passed in both ID positions.
                        telroZo.Nucleus.Common.PraxisCalendar.AddOrUpdateCalendarEvent(newdate, NucleusApp.DBConn.RunScalarQry("SELECT RecordKey From Data WHERE RecordType='SzemAdatok' AND Root=" & _rootid) & ", Jogosítvány lejár.", "J", _rootid, _rootid, 0, False, True)
                    End If
                    dt.Clear()
                    dt.Dispose()
                End If
            End If
        End If
        NucleusApplication.RefreshDokumentumList(ParentForm)

    End Sub

    ''' <summary>
    ''' Each panel reads only the first row of its query. The root panel reads the live Data row of
    ''' the root record. TORZSKARTON reads the archived record itself. Other panels read archived
    ''' children of RecordID, matched by record type, version and, when Param is set, record key.
    ''' </summary>
    Private Sub PopulateArchiveForm(Form As nedForm, RecordID As Long, TitleRecKey As String)
        Dim dt As DataTable = Nothing
        Dim rw As DataRow
        Dim xmls As String
        Dim Root As Long = NucleusApp.DBConn.RunScalarQry("SELECT Root FROM ArchiveData WHERE ID=" & RecordID)
        ' When the archived row has Root 0 (or none is found), the record is itself the root, so
        ' RecordID is used.
        If Root = 0 Then Root = RecordID 'beteglap rekord
        Form.RecID = RecordID
        For Each FormPanel As nedFormPanel In Form.Panels

            If FormPanel.Name = Form.RootPanel Then
                dt = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM Data WHERE ID=" & Root)
            ElseIf FormPanel.Name = "TORZSKARTON" Then
                dt = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM ArchiveData WHERE ID=" & RecordID)
            Else
                If FormPanel.Param <> "" Then
                    dt = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM ArchiveData WHERE Parent=" & RecordID & " and RecordType='" & FormPanel.RecordType & "' and Version=" & FormPanel.RecordVersion & " and Recordkey='" & FormPanel.Param & "'")
                Else
                    dt = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM ArchiveData WHERE Parent=" & RecordID & " and RecordType='" & FormPanel.RecordType & "' and Version=" & FormPanel.RecordVersion)
                End If
            End If
            If Not dt Is Nothing Then
                rw = dt.Rows(0)

                ' The panel whose record type equals TitleRecKey supplies the window caption from
                ' its record key. Passing Nothing leaves the caption unchanged.
                If TitleRecKey IsNot Nothing AndAlso TitleRecKey = rw("RecordType") Then
                    Form.Text = rw.Item("RecordKey")
                    Form.Refresh()
                End If
                'Ha előzmény kerül betöltésre, az eredeti nem törzsrekord, hanem előzmény kerül betöltésre és a tartalom felülíródik!
                'összekeveredhet a törzs és az előzmény! 

                If rw.Item("XML") = "" Then
                    xmls = rw.Item("LargeXML")
                Else
                    xmls = rw.Item("XML")
                End If

                FormPanel.PopulatePanel(rw.Item("RecordType"), rw.Item("Version"), rw.Item("ID"), rw.Item("RecordKey"), rw.Item("Root"), rw.Item("Parent"), xmls)
                rw = Nothing
                dt.Clear()
                dt.Dispose()
            End If
        Next
        ' Initialized is called only after every panel has been populated.
        Form.Initialized()
        If dt IsNot Nothing Then
            dt.Clear()
            dt.Dispose()
        End If


    End Sub


    ''' <summary>
    ''' GetStudyDateAndUID returns the date-time and the study UID separated by a tab. The first
    ''' part is read as yyyyMMdd, one separator character, then HHmm. Characters 0–7 give
    ''' "yyyy.MM.dd" and characters 9–12 give "HH:mm".
    ''' </summary>
    Private Sub GetLeletFromeRad(oPanel As nedFormPanel, url As String)
        Dim oForm As nedForm = oPanel.FindForm()
        Dim eRad As New Common.ExternalConnections.eRadConn(url)
        Dim DateTime As String = eRad.GetStudyDateAndUID(oForm.GetControlValue("VIZSGADATOK", "VIZSGID"))
        If String.IsNullOrEmpty(DateTime) Then
            NucleusApplication.ShowWarrning("A vizsgálat nem található az eRad-ban", oForm)
            Exit Sub
        End If
        Dim x = DateTime.Split(ControlChars.Tab)
        Dim sdat, stime, suid As String
        ' Without a tab, date, time and UID stay empty and GetReport is called with an empty UID.
        If x.Length > 1 Then
            sdat = x(0).Substring(0, 4) & "." & x(0).Substring(4, 2) & "." & x(0).Substring(6, 2)
            stime = x(0).Substring(9, 2) & ":" & x(0).Substring(11, 2)
            suid = x(1)
        Else
            sdat = ""
            stime = ""
            suid = ""
        End If

        Dim Ret As eRadLelet = eRad.GetReport(suid)
        If Ret.UID = "" Then
            NucleusApplication.ShowWarrning("A vizsgálatról még nem készült lelet az eRad-ban", oForm)
            Exit Sub
        End If

        ' A status starting with F or V is taken over directly. For any other status, OrElse means
        ' the user is asked, and the report is only copied on Yes.
        If Ret.Status.StartsWith("F") OrElse Ret.Status.StartsWith("V") OrElse NucleusApplication.ShowYesNoQuestion("Lelet átvétel", "A lelet még nem végleges! Biztos, hogy átveszi a leletet?", oForm) Then
            oPanel.SetControlValue("LELET", Ret.ObservationResult)
            ' The first run of digits in the Doctor text is used as the user code, and the field
            ' gets "code - name" from Users. When the text has no digits the code is empty.
            Dim SugID As String = Regex.Match(Ret.Doctor, "\d+").Value

            oForm.SetControlValue("VIZSGADATOK", "CTMRLELET", NucleusApp.DBConn.RunScalarQry("SELECT RTRIM(UserKod) + ' - ' + UserNev FROM Users WHERE UserKod='" & SugID & "'"))
            ' The opinion field is only overwritten when the report has a non-empty impression.
            If String.IsNullOrEmpty(Ret.Impression) = False Then oForm.SetControlValue("DIAGNOZISOK", "ORVOSIVELEMENY", Ret.Impression)
            oForm.SetControlValue("VIZSGADATOK", "VIZSGDAT", sdat)
            oForm.SetControlValue("VIZSGADATOK", "VIZSGTIME", stime)

        End If
    End Sub
    ''' <summary>
    ''' Maps an examination ID to an accession number through the GetACCN stored procedure. The
    ''' two-argument If returns vizsgid itself when the query yields Nothing.
    ''' </summary>
    Private Function GetACCN(vizsgid As String) As String
        Return If(NucleusApp.DBConn.RunScalarQry($"EXEC GetACCN '{Replace(vizsgid, "'", "''")}'"), vizsgid)
    End Function
    ''' <summary>
    ''' Credentials come from the "eRad Credentials" configuration entry. The wait cursor is reset
    ''' in Finally, so it is cleared even when the web service call throws.
    ''' </summary>
    Private Sub GetLeletFromeRADWS(oPanel As nedFormPanel, url As String)
        Dim oForm As nedForm = oPanel.FindForm()
        Dim Cfgpar As New NucleusApplication.ConfigPar("eRad Credentials")
        Application.UseWaitCursor = True
        Try
        Using eRad As New eRADWebServiceClient(url, Cfgpar.Resource, Cfgpar.ConfigString)
            Dim leletids As eRADWebService.FieldIDValuePairType() = Nothing
            Dim status As String = Nothing
            If eRad.GetReport(GetACCN(oForm.GetControlValue("VIZSGADATOK", "VIZSGID")), leletids, status) Then

                If Not leletids Is Nothing Then
                    Dim stat As Object = ""
                    Dim result As Object = ""
                    Dim imp As Object = ""
                    Dim dat As Object = ""
                    ' Report fields arrive as column ID/value pairs: ISTI is the status, SRFT the
                    ' result text, SRIT the impression and IADT the date-time. ITAN is matched but
                    ' its value is not used.
                    For Each idp In leletids
                        Select Case idp.Colid
                            Case "ISTI"
                                stat = idp.Value
                            Case "SRFT"
                                result = idp.Value
                            Case "SRIT"
                                imp = idp.Value
                            Case "IADT"
                                dat = idp.Value
                            Case "ITAN"
                        End Select
                    Next
                    If stat = "APPROVED" Then

                        oPanel.SetControlValue("LELET", result)
                        oForm.SetControlValue("DIAGNOZISOK", "ORVOSIVELEMENY", imp)
                        ' The IADT value is read as "yyyy-MM-dd" plus one separator and "HH:mm".
                        ' Swapping hyphens for dots in the first 10 characters gives the date, and
                        ' characters 11–15 give the time.
                        oForm.SetControlValue("VIZSGADATOK", "VIZSGDAT", dat.Replace("-", ".").Substring(0, 10))
                        oForm.SetControlValue("VIZSGADATOK", "VIZSGTIME", dat.Substring(11, 5))
                    Else
                        MessageBox.Show("Riport még nem jóváhagyott!")
                    End If
                Else
                    MessageBox.Show("Riport nem található!")
                End If
            Else
                ' When GetReport returns False, status holds the text shown to the user.
                MessageBox.Show(status)
            End If
        End Using
        Finally
        Application.UseWaitCursor = False
        End Try
    End Sub
    ''' <summary>
    ''' Runs only for an unsaved panel. The user picks a date and time in the VisszBetegNaplo
    ''' dialog, the journal number is generated for that day, and the form is saved with that
    ''' timestamp instead of the current time.
    ''' </summary>
    Private Sub VisszaMenolegesVizsgalat(oPanel As nedFormPanel, ExactTime As Boolean)
        If oPanel.RecordID <> 0 Then Exit Sub
        Dim title As String = "Naplóadatok visszamenőleges rögzítése"
        Dim cimPanel As String = "VisszBetegNaplo"
        Using F As PanelDialog = New PanelDialog(title, cimPanel, 0, AddressOf CallBack, True, NucleusApp.GUI.KartScale, NucleusApp.GUI.DPIScale)
            If F.ShowDialog() <> DialogResult.OK Then
                Exit Sub
            End If
            Dim dlgpanel As nedFormPanel = F.GetDialogPanel()
            Dim naplosorszam As String = Nothing
            Dim sdat As String = dlgpanel.GetControlValue("DATUM")
            Dim stime As String = dlgpanel.GetControlValue("TIME")
            ' An empty time becomes 08:00, and spaces from fixed-width input become zeros, so "
            ' 9:30" becomes "09:30". Shorter strings are padded with "00", then "0", up to five
            ' characters.
            If stime = "" Then
                stime = "08:00"
            Else
                stime = stime.Replace(" ", "0")
            End If
            If stime.Length < 4 Then stime = stime & "00"
            If stime.Length < 5 Then stime = stime & "0"

            Dim dat As DateTime
            ' An unparseable date and time closes the dialog without saving or any message.
            If Not DateTime.TryParse(sdat & " " & stime, dat) Then
                Exit Sub
            End If
            naplosorszam = NewNaploSorszam(dat.ToString("yyyyMMdd"))
            If naplosorszam Is Nothing Then
                Exit Sub
            End If
            Dim oForm As nedForm = oPanel.FindForm()

            oPanel.Controls.Item("NAPLOSORSZAM").Text = naplosorszam
            oForm.Text = oForm.Text & " : " & dat.ToString("yyyy.MM.dd HH:mm")
            oPanel.HideControl("_BT2", True)
            oPanel.SetControlValue("_TIME", stime)
            oForm.Refresh()
            ' SaveForm receives the chosen timestamp, the same value shown in the caption.
            SaveForm(oPanel.FindForm(), dat.ToString("yyyy.MM.dd HH:mm"), True)
        End Using

    End Sub
    ''' <summary>
    ''' Returns True when a number could not be generated, which the save messages treat as a reason
    ''' to stop saving. It returns False when generation succeeded or the panel is not one of the
    ''' listed new-record panels.
    ''' </summary>
    Private Function GenerateSerieNums(oForm As nedForm, oPanel As nedFormPanel) As Boolean
        Dim Retval As Boolean = False
        'Vizsgálólap
        If oPanel.Name = "REGISZTER" And oPanel.RecordID = 0 Then
            Dim SerNum As Integer = NucleusApp.DBConn.GetNewSerieNum("REGISZTERSZAM")
            If SerNum = 0 Then
                MsgBox("A regiszterszám generálása nem sikerült. Az adatok elmentése nem folytatható!", MsgBoxStyle.Exclamation, "Regiszterszám generálási hiba")
                Retval = True
            Else
                ' Zero-pads to five digits: 42 gives "0000042", whose right five characters are
                ' "00042". A number with more than five digits keeps only its last five.
                oPanel.Controls.Item("REGISZTERSZAM").Text = Right("00000" & SerNum, 5)
            End If
        ElseIf oPanel.Name = "BETEGFORGNAPLO" And oPanel.RecordID = 0 Then
            ' Called without a date, unlike the backdated path in VisszaMenolegesVizsgalat, and
            ' the caption and _TIME use the current time.
            Dim naplosorszam As String = NewNaploSorszam()
            If naplosorszam Is Nothing Then
                MsgBox("A naplósorszám generálása nem sikerült. Az adatok elmentése nem folytatható!", MsgBoxStyle.Exclamation, "Naplósorszám generálási hiba")
                Retval = True
            Else
                oPanel.Controls.Item("NAPLOSORSZAM").Text = naplosorszam
                oForm.Text = oForm.Text & " : " & Now.ToString("yyyy.MM.dd HH:mm")
                oPanel.SetControlValue("_TIME", Now.ToString("HH:mm"))
                oForm.Refresh()
            End If
            ' _BT2 is hidden whether or not the number was generated.
            oPanel.HideControl("_BT2", True)
        ElseIf oPanel.Name = "ELLATASNAPLO" And oPanel.RecordID = 0 Then
            ' ELLATASNAPLO and ESETNAPLO both draw from sequence "001", while SZURNAPLO below uses
            ' "002".
            Dim naplosorszam As String = NewEllatasNaploSorszam("001")
            If naplosorszam Is Nothing Then
                MsgBox("Az ellátás naplósorszám generálása nem sikerült. Az adatok elmentése nem folytatható!", MsgBoxStyle.Exclamation, "Naplósorszám generálási hiba")
                Retval = True
            Else
                oPanel.Controls.Item("NAPLOSORSZAM").Text = naplosorszam
                oForm.Text = oForm.Text & " : " & naplosorszam
                oForm.Refresh()
            End If
        ElseIf oPanel.Name = "ESETNAPLO" And oPanel.RecordID = 0 Then
            Dim naplosorszam As String = NewEllatasNaploSorszam("001")

            If naplosorszam Is Nothing Then
                MsgBox("Az eset naplósorszám generálása nem sikerült. Az adatok elmentése nem folytatható!", MsgBoxStyle.Exclamation, "Naplósorszám generálási hiba")
                Retval = True
            Else
                oPanel.Controls.Item("NAPLOSORSZAM").Text = naplosorszam
                oForm.Text = oForm.Text & " : " & naplosorszam
                oForm.Refresh()
            End If
        ElseIf oPanel.Name = "SZURNAPLO" And oPanel.RecordID = 0 Then
            Dim SzuresSorszam As String = NewEllatasNaploSorszam("002")

            If SzuresSorszam Is Nothing Then
                MsgBox("Az szűrés esetazonosító generálása nem sikerült. Az adatok elmentése nem folytatható!", MsgBoxStyle.Exclamation, "Azonosító generálási hiba")
                Retval = True
            Else
                oPanel.Controls.Item("SZURESSORSZAM").Text = SzuresSorszam
                oForm.Text = oForm.Text & " : " & SzuresSorszam
                oForm.Refresh()
            End If
        ElseIf oPanel.Name = "NOVERNAPLO" And oPanel.RecordID = 0 Then
            ' Nurse journal numbers use the prefix "N" followed by today's date as yyyyMMdd.
            Dim naplosorszam As String = NewNoverNaploSorszam("N" & Today.ToString("yyyyMMdd"))
            If naplosorszam Is Nothing Then
                MsgBox("A nővérnapló-sorszám generálása nem sikerült. Az adatok elmentése nem folytatható!", MsgBoxStyle.Exclamation, "Naplósorszám generálási hiba")
                Retval = True
            Else
                oPanel.Controls.Item("NAPLOSORSZAM").Text = naplosorszam
                oForm.Text = oForm.Text & " : " & Now.ToString("yyyy.MM.dd HH:mm")
                oPanel.SetControlValue("_TIME", Now.ToString("HH:mm"))
                oForm.Refresh()
            End If
        End If
        Return Retval
    End Function

End Class
