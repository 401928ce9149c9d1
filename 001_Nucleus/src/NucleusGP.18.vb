' Part of the NucleusGP class that fills report forms and rich-text documents with patient data
' read from the database. KabszF1 and OrsziF1 handle popup picks on named report controls and copy
' values from stored XML records or lists into other report elements. ReportF2 opens a command
' popup, and ReportF2PopupCallback then either inserts RTF or plain text at the caret, copies an
' earlier document into the form, or opens a child popup that routes back to the same callback.
' RtfDocMenuItemClick offers a similar set of inserts for RTFDocument editors, keyed by short
' codes, and the Format helpers render lists as RTF or plain text. SQL text is built by
' concatenation, and SqlStr doubles single quotes in string values.
Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.nedRecept

Partial Public Class NucleusGP


#Region "Kabsz Report"

    ''' <summary>
    ''' Reads the ERT_KOD attribute from the data XML of each KABSZREND report for the root that was
    ''' created within the last three months. Every matching row yields one entry, duplicates
    ''' included, and no rows gives an empty list.
    ''' </summary>
    Private Function GetKabszErtList(ByVal RootID As Long) As List(Of String)
        Dim RES As New List(Of String)
        Dim recd As List(Of String)
        Dim DAT As Date = Today
        ' AddMonths clamps to the end of the target month, so going back from day 31 into a 30-day
        ' month lands on day 30. The cutoff is sent as a yyyy.MM.dd literal.
        DAT = DAT.AddMonths(-3)
        recd = NucleusApp.DBConn.RunSqlToList("SELECT D2.XML FROM Dokumentumok D1 INNER JOIN Data D2 ON D1.ReportRecordID = D2.ID " & _
                                              "WHERE D1.ReportName='KABSZREND' AND D1.Created > '" & DAT.ToString("yyyy.MM.dd") & "' AND D1.Root = " & RootID)
        For Each strr As String In recd
            RES.Add(XmlFunctions.GetXMLAttribute(strr, "ERT_KOD"))
        Next

        Return RES
    End Function

    ''' <summary>
    ''' Unlike GetKabszErtList, this has no date filter. It returns the distinct GYOGYSZERTAR values
    ''' in first-seen order.
    ''' </summary>
    Private Function GetGyogyszertarList(ByVal RootID As Long) As List(Of String)
        Dim RES As New List(Of String)
        Dim rec As String
        Dim recd As List(Of String)

        recd = NucleusApp.DBConn.RunSqlToList("SELECT D2.XML FROM Dokumentumok D1 INNER JOIN Data D2 ON D1.ReportRecordID = D2.ID " & _
                                              "WHERE D1.ReportName='KABSZREND' AND D1.Root = " & RootID)
        For Each strr As String In recd
            rec = XmlFunctions.GetXMLAttribute(strr, "GYOGYSZERTAR")
            If Not RES.Contains(rec) Then RES.Add(rec)
        Next

        Return RES
    End Function

    ''' <summary>
    ''' Details(0) is the control that raised the event, Details(1) its name and Details(2) the
    ''' picked text, and only KABSZER_P is handled. The picked line is written into the control, and
    ''' the Recept record whose key matches is loaded, newest ID first. Its issue date, dosage and
    ''' quantity are then copied into three other report elements.
    ''' </summary>
    Private Sub KabszF1(ByVal sender As Object, ByVal e As nedEventArgs)
        If e.Details(1).ToString <> "KABSZER_P" Then Exit Sub
        Dim sndctl As Control = e.Details(0)
        Dim RepForm As nedReportForm = sndctl.FindForm()
        Dim colp As String = e.Details(2)
        Dim receptXml As String
        sndctl.Text = colp
        ' Skips the first character and takes the next nine, so colp must hold at least 10
        ' characters or Substring throws.
        Dim key As String = colp.Substring(1, 9)
        receptXml = NucleusApp.DBConn.RunScalarQry(String.Format("SELECT XML FROM Data WHERE Root={0} AND RecordType='Recept' AND RecordKey='{1}' ORDER BY ID DESC", RepForm.RootID, SqlStr(key)))
        Dim sds As String = XmlFunctions.GetXMLAttribute(receptXml, "KIALLDAT")
        ' Only an eight-digit value is reformatted, so "12345678" becomes "1234.56.78". A value of
        ' any other length, including an empty one, is shown unchanged.
        If sds.Length = 8 Then
            sds = String.Format("{0}.{1}.{2}", sds.Substring(0, 4), sds.Substring(4, 2), sds.Substring(6, 2))
        End If
        RepForm.GetReportElement("VENY_KIALL_DAT").Text = sds
        RepForm.GetReportElement("ADAGOLAS").Text = XmlFunctions.GetXMLAttribute(receptXml, "DOZIS")
        RepForm.GetReportElement("ALK_MENNY").Text = XmlFunctions.GetXMLAttribute(receptXml, "MENNYISEG")
    End Sub

    ''' <summary>
    ''' Dispatches on the control name in Details(1), and names other than these two are ignored.
    ''' For ORSZI_ALAPBET_P the pick is split on '|': "A|B" puts "A" in the control and "B" in
    ''' ORSZI_ALAPBET_DAT, while "A" alone leaves the date element untouched. For TAPZLIST_P the
    ''' control receives CreateTPList for the form's root.
    ''' </summary>
    Private Sub OrsziF1(ByVal sender As Object, ByVal e As nedEventArgs)
        Dim sndctl As Control = e.Details(0)
        Dim colp As String = e.Details(2)
        Dim RepForm As nedReportForm = sndctl.FindForm()
        Dim ctlnam As String = e.Details(1)
        Dim entr() As String
        Select Case ctlnam
            Case "ORSZI_ALAPBET_P"
                entr = colp.Split("|"c)
                sndctl.Text = entr(0)
                If entr.Length > 1 Then
                    sndctl = RepForm.GetReportElement("ORSZI_ALAPBET_DAT")
                    sndctl.Text = entr(1)
                End If
            Case "TAPZLIST_P"
                sndctl.Text = CreateTPList(RepForm.RootID, 2)
        End Select
    End Sub

#End Region
    ''' <summary>
    ''' Shows the RptF2List values, ordered by Code, as a simple command popup anchored on the text
    ''' box. The user's choice arrives in ReportF2PopupCallback.
    ''' </summary>
    Private Sub ReportF2(ByVal RTB As RichTextBox)
        Dim res As List(Of String) = NucleusApp.DBConn.RunSqlToList("SELECT Value FROM Lists WHERE Name='RptF2List' ORDER BY Code")
        NucleusApplication.ShowPopup(nedPopup.ListMode.Simple, res, RTB, nedPopup.SelectionAction.Command, AddressOf ReportF2PopupCallback)
        res.Clear()
    End Sub

    ''' <summary>
    ''' Turns Nothing into an empty string and doubles each single quote, so "a'b" becomes "a''b".
    ''' This keeps a value inside its quoted SQL literal.
    ''' </summary>
    Private Shared Function SqlStr(ByVal value As String) As String
        Return If(value, "").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Looks up documents for the form's root whose LastUpdated, formatted with SQL Server style
    ''' 102 (yyyy.mm.dd), and Description match the list entry built in ReportF2PopupCallback. The
    ''' newest match is used. If nothing is found, the form is left unchanged.
    ''' </summary>
    Private Sub CopyDoc(ReportForm As nedReportForm, DateStr As String, DocDesc As String)
        Dim DocVals As Object() = NucleusApp.DBConn.RunSqlToRow($"SELECT D1.XML,D1.LargeXml,D2.XML FROM Dokumentumok DC INNER JOIN Data D1 ON DC.ReportRecordID=D1.ID INNER JOIN Data D2 ON DC.FormDataRecID=D2.ID WHERE DC.Root={ReportForm.RootID} AND Convert(nvarchar(10), DC.LastUpdated, 102)='{SqlStr(DateStr)}' AND Description='{SqlStr(DocDesc)}' ORDER BY DC.LastUpdated DESC")
        If DocVals Is Nothing Then Exit Sub
        ' A DBNull XML column also gives "" through ToString, so in that case the report is filled
        ' from LargeXml instead. The panel is always filled from the linked form data record.
        If DocVals(0).ToString = "" Then
            ReportForm.PopulateReport(DocVals(1).ToString, True)
        Else
            ReportForm.PopulateReport(DocVals(0).ToString, True)
        End If
        ReportForm.PopulatePanel(DocVals(2).ToString)
    End Sub


    ''' <summary>
    ''' Maps a menu code to text for the document. The linec argument of InsertText is False for
    ''' GYT, 31 and 32 and True for the others. An unknown code leaves br empty, so nothing is
    ''' inserted.
    ''' </summary>
    Private Sub RtfDocMenuItemClick(doc As RTFDocument, item As String)
        Dim br As String = ""
        Dim linec As Boolean = True
        Select Case item
            Case "GYT"
                br = BeutGyorsTolt(doc.RootID, doc.ParentID, doc.GetReportPanel)
                linec = False
            Case "31"
                br = GyszerLists.CreateAllGyListRTF(Nothing, NucleusApplication.CreateAllGyogyszerList(doc.RootID, False))
                linec = False
            Case "32"
                br = GyszerLists.CreateAllSegEszkListRTF(Nothing, Person.AllSegedeszkList(doc.RootID))
                linec = False
            Case "21"
                br = Kartonok.VizsgalatiLap.GetPanaszok(doc.ParentID, True)
            Case "22"
                br = Kartonok.VizsgalatiLap.GetVizsgalatokFormatted(doc.ParentID, True)
            Case "23"
                br = Kartonok.VizsgalatiLap.GetOrvosiVelemeny(doc.ParentID, True)
            Case "26"
                br = Kartonok.VizsgalatiLap.GetVizsgLapRtf(doc.RootID, doc.ParentID, Nothing, NucleusApp.GUI.RTFDocDefaultFont.FontFamily.Name, CInt(NucleusApp.GUI.RTFDocDefaultFont.Size))
            Case "15"
                br = FormatAlapstatuszRTF(Person.GetLastStatus(doc.RootID), Nothing)
            Case "11"
                br = GetKorelozmenyStr(doc.RootID, True)
            Case "12"
                br = FormatGondozasokList(NucleusApplication.CreateGondozasokList(doc.RootID), True)
            Case "13"
                br = FormatKronbetegsList(Person.GetKronbetegsList(doc.RootID, 0), True)
            Case "24"
                br = NucleusApp.FormatDiagList(Kartonok.VizsgalatiLap.GetAktualisDiagList(doc.ParentID), True)
            Case "14"
                br = FormatAllergiakList(Person.GetAllergiakList(doc.RootID), True, vbCrLf)
            Case "25"
                br = NucleusApp.FormatGyszerList("Aktuálisan rendelt gyógyszerek, készítmények", Kartonok.VizsgalatiLap.FelirtGyogyszerList(doc.ParentID), True)
                ' Code 25 inserts the prescribed-drug list here, then reuses br so that the
                ' therapy text is inserted after it by the shared call below.
                doc.InsertText(br, RTFDocument.FontStyle.Regular, True)
                br = Kartonok.VizsgalatiLap.GetTerapia(doc.ParentID, True)
        End Select
        If Not String.IsNullOrEmpty(br) Then
            doc.InsertText(br, RTFDocument.FontStyle.Regular, linec)
        End If
    End Sub

    ''' <summary>
    ''' Details(0) is the target RichTextBox, Details(1) the command and Details(2) the chosen text.
    ''' Commands ending in "_P_P" are answers from child popups and return early after SetProcessed.
    ''' Any other command treats resp as a top-level choice.
    ''' </summary>
    Private Sub ReportF2PopupCallback(sender As Object, e As nedEventArgs)
        Dim lst As List(Of String) = Nothing, lstmode As nedPopup.ListMode = nedPopup.ListMode.Simple, br As String = "", repst As String = ""
        Dim CtlPopup As nedPopup = sender, popCtl As RichTextBox = e.Details(0), cmd As String = e.Details(1), resp As String = e.Details(2)
        Dim RepForm As nedReportForm = popCtl.FindForm
        If Right(cmd, 4) = "_P_P" Then
            If cmd = "KorDok_P_P" Then
                ' The entries are built as the style-102 date, then " - ", then the description,
                ' so ls(0) is the date and ls(1) the description. With fewer than two parts
                ' nothing is copied.
                Dim ls() As String = resp.Split(New String() {" - "}, StringSplitOptions.RemoveEmptyEntries)
                If ls.Length > 1 Then
                    CopyDoc(RepForm, ls(0), ls(1))
                End If
            Else
                ' Any other "_P_P" command is a template pick. The template RTF stored under that
                ' code replaces the selection. Then the whole box text is scanned for form fields,
                ' which are filled from CollectFormData over the report panel.
                popCtl.SelectedRtf = NucleusApp.DBConn.RunSqlQuery("SELECT Value FROM Lists WHERE Name like 'RTFSablonok%' AND Code='" & SqlStr(resp) & "'")
                Dim st As String = popCtl.Text, Lst2 As List(Of String) = nedReportForm.GetFormFields(st)
                Dim CtlList() As String = CollectFormData(RepForm.GetReportPanel, Lst2, "", RepForm.ParentID, RepForm.RootID, RepForm.ParentID)
                nedReportForm.ProcessFormFields(popCtl, Lst2, CtlList)
                Lst2.Clear()
            End If
            CtlPopup.SetProcessed()
            Exit Sub
        End If
        ' Each choice sets br, which is inserted as RTF, repst, which is inserted as plain text,
        ' or lst, which opens a child popup. The Terápia choice sets both br and repst, and the
        ' RTF goes in first.
        Select Case resp
            Case "Mai dátum"
                repst = NucleusApplication.GetTodayDateString()
            Case "Továbbküldés iránya"
                repst = RepForm.GetReportPanel.GetControlValue("KGY_KOD") & " - " & RepForm.GetReportPanel.GetControlValue("KGY_NEV")
            Case "Szöveg sablonok ..."
                lst = NucleusApp.DBConn.RunSqlToList("SELECT Code FROM Lists WHERE Name like 'RTFSablonok%' ORDER BY Code")
            Case "Korábbi dokumentumok bemásolása"
                ' Renaming the popup marks the next answer as a document pick. The branch above
                ' matches it by the command KorDok_P_P.
                CType(sender, Control).Name = "KorDok_P"
                lst = NucleusApp.DBConn.RunSqlToList("SELECT Convert(nvarchar(10), LastUpdated, 102) + ' - ' + Description FROM Dokumentumok DC WHERE Root = " & RepForm.RootID &
                                                     " AND ReportName = '" & SqlStr(RepForm.ReportName) & "' ORDER BY LastUpdated Desc")
            Case "Állandó gyógyszerek listája"
                br = GyszerLists.CreateAllGyListRTF(Nothing, NucleusApplication.CreateAllGyogyszerList(RepForm.RootID))
            Case "Rendszeresen rendelt segédeszközök listája"
                br = GyszerLists.CreateAllSegEszkListRTF(Nothing, Person.AllSegedeszkList(RepForm.RootID))
            Case "Panaszok beillesztése a vizsgálati lapról"
                br = Kartonok.VizsgalatiLap.GetPanaszok(RepForm.ParentID)
            Case "Vizsgálatok beillesztése a vizsgálati lapról"
                br = Kartonok.VizsgalatiLap.GetVizsgalatokFormatted(RepForm.ParentID)
            Case "Orvosi vélemény beillesztése a vizsgálati lapról"
                br = Kartonok.VizsgalatiLap.GetOrvosiVelemeny(RepForm.ParentID)
            Case "Vizsgálati lap összefoglaló beillesztése"
                br = Kartonok.VizsgalatiLap.GetVizsgLapRtf(RepForm.RootID, Nothing, RepForm.ParentID, NucleusApp.GUI.RTFDocDefaultFont.FontFamily.Name, NucleusApp.GUI.RTFDocDefaultFont.Size)
            Case "Alapstátusz beillesztése"
                br = FormatAlapstatuszRTF(Person.GetLastStatus(RepForm.RootID), Nothing)
            Case "Kórelőzmények"
                br = GetKorelozmenyStr(RepForm.RootID)
            Case "Gondozások listája"
                br = FormatGondozasokList(NucleusApp.CreateGondozasokList(RepForm.RootID), True)
            Case "Krónikus betegségek listája"
                br = FormatKronbetegsList(Person.GetKronbetegsList(RepForm.RootID, 0), True)
            Case "Diagnózisok beillesztése a vizsgálati lapról"
                br = NucleusApp.FormatDiagList(Kartonok.VizsgalatiLap.GetAktualisDiagList(RepForm.ParentID), True)
            Case "Allergiák listája"
                br = FormatAllergiakList(Person.GetAllergiakList(RepForm.RootID), True, vbCrLf)
            Case "Terápia beillesztése a vizsgálati lapról"
                br = NucleusApp.FormatGyszerList("Aktuálisan rendelt gyógyszerek, készítmények", Kartonok.VizsgalatiLap.FelirtGyogyszerList(RepForm.ParentID))
                repst = Kartonok.VizsgalatiLap.GetTerapia(RepForm.ParentID, False)
        End Select
        If Not String.IsNullOrEmpty(br) Then
            popCtl.SelectedRtf = br
        End If
        If Not String.IsNullOrEmpty(repst) Then
            popCtl.SelectedText = repst
        End If
        ' An empty or missing list closes the popup, so a choice with no templates or no earlier
        ' documents simply ends the interaction.
        If lst IsNot Nothing AndAlso lst.Count > 0 Then
            CtlPopup.ChildPopup(lstmode, lst, sender, nedPopup.SelectionAction.Command, AddressOf ReportF2PopupCallback)
        Else
            CtlPopup.Close()
        End If
    End Sub

    ''' <summary>
    ''' In RTF mode an empty list still renders a document with no paragraph, not "". Otherwise it
    ''' renders a bold heading followed by each item with ", ", including after the last one. In
    ''' plain mode each item is followed by delim, so ["a","b"] with vbCrLf gives "a" vbCrLf "b"
    ''' vbCrLf. A Nothing list throws in both modes.
    ''' </summary>
    Private Function FormatAllergiakList(ByVal LST As List(Of String), ByVal ReturnAsRtf As Boolean, ByVal delim As String) As String
        Dim br As String
        If ReturnAsRtf Then
            Dim document As New RtfWriter.RtfDocument(RtfWriter.PaperSize.A4_210x297mm, RtfWriter.PaperOrientation.Portrait, RtfWriter.Lcid.Hungarian_Hungary,
                                                             NucleusApp.GUI.RTFDocDefaultFont.FontFamily.Name, CInt(NucleusApp.GUI.RTFDocDefaultFont.Size))
            If LST.Count > 0 Then
                Dim para As RtfWriter.RtfParagraph = document.addParagraph
                Dim font As RtfWriter.FontDescriptor = document.createFont(NucleusApp.GUI.RTFDocDefaultFont.FontFamily.Name)
                para.AddText("A beteg ismert allergiái:" & Chr(13) & Chr(10), font,
                                                    NucleusApp.GUI.RTFDocDefaultFont.Size, RtfWriter.FontStyleFlag.Bold)
                For Each ert As String In LST
                    para.AddText(ert & ", ")
                Next
                para.AddText(vbNewLine)
            End If
            br = document.render()
        Else
            br = ""
            If LST.Count > 0 Then
                For Each ert As String In LST
                    br += ert & delim
                Next
            End If
        End If
        Return br
    End Function

    ''' <summary>
    ''' Loads the vaccination records into TK, then lays them out as a four-column Courier New 8
    ''' table with widths 11, 31, 17 and 34. The table is written as the next page of the supplied
    ''' document, whose render result is returned.
    ''' </summary>
    Private Function FormatOltasokRtf(document As RtfWriter.RtfDocument, ByVal TK As Kartonok.Torzskarton) As String
        TK.LoadOltasok(Nothing)
        Dim tab0 As New RTFTable(TK.Oltasok.Records, "Courier New", 8, 999)
        tab0.SetColumns("Dátum", "Oltóanyag", "Olt.a. száma", "Megjegyzés")
        tab0.SetColumnsWidths(11, 31, 17, 34)
        Return tab0.GenerateNextPage(document)
    End Function

    ''' <summary>
    ''' Uses columns 1 and 5 of each row, giving "(c1) c5" lines under a bold heading in RTF mode
    ''' and "c1: c5" lines in plain mode. DirectCast to String throws on DBNull or non-string cells.
    ''' A Nothing table gives an empty rendered document or "", depending on the mode.
    ''' </summary>
    Private Function FormatGondozasokList(ByVal DTS As DataTable, ByVal ReturnAsRtf As Boolean) As String
        Dim br As String, row As DataRow
        If ReturnAsRtf Then
            Dim document As New RtfWriter.RtfDocument(RtfWriter.PaperSize.A4_210x297mm, RtfWriter.PaperOrientation.Portrait, RtfWriter.Lcid.Hungarian_Hungary,
                                                             NucleusApp.GUI.RTFDocDefaultFont.FontFamily.Name, CInt(NucleusApp.GUI.RTFDocDefaultFont.Size))
            If DTS IsNot Nothing Then
                Dim para As RtfWriter.RtfParagraph = document.addParagraph
                Dim font As RtfWriter.FontDescriptor = document.createFont(NucleusApp.GUI.RTFDocDefaultFont.FontFamily.Name)
                para.AddText("Gondozást igénylő betegségek:" & Chr(13) & Chr(10), font,
                                                    NucleusApp.GUI.RTFDocDefaultFont.Size, RtfWriter.FontStyleFlag.Bold)
                For Each row In DTS.Rows
                    para.AddText("(" & DirectCast(row(1), String) & ") " & DirectCast(row(5), String) & vbNewLine)
                Next
                ' The caller's table is emptied and disposed here in both modes, so it must not be
                ' used after this call.
                DTS.Clear()
                DTS.Dispose()
            End If
            br = document.render()
        Else
            br = ""
            If (DTS IsNot Nothing) Then
                For Each row In DTS.Rows
                    br += DirectCast(row(1), String) & ": " & DirectCast(row(5), String) & vbNewLine
                Next
                DTS.Clear()
                DTS.Dispose()
            End If
        End If
        Return br
    End Function

End Class
